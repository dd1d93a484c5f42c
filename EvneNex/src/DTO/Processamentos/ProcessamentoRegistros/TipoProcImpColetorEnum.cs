/*
 * Collector import processing kinds; the only value is RVSemRelacionamento, 1.
 */
namespace EvneNex.DTO.Processamentos.ProcessamentoRegistros
{
    public enum TipoProcImpColetorEnum
    {
        RVSemRelacionamento = 1
    }
}
