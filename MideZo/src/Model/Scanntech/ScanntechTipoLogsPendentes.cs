/*
 * Integer codes passed as tipoTransmissao to pick which pending Scanntech logs to query.
 */
namespace MideZo.Model.Scanntech
{
    public abstract class ScanntechTipoLogsPendentes
    {
        public const int MOVIMENTO_VENDAS = 1;
        public const int FECHAMENTO_DIARIO = 2;
        public const int FECHAMENTO_PROMOCAO = 3;
    }
}
