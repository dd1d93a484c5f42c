/*
 * Maps each FuncaoTransportador value to an HTTP method name. SalvarConfiguracoes gives POST;
 * Iniciar, Encerrar, Reiniciar and ReinicializacaoNecessaria give GET. Any other value returns an
 * empty string.
 */
namespace CydeRo.Model
{
    class TransportadorMethodFactory
    {
        public string CriarMethod(FuncaoTransportador funcao)
        {
            string GET = "GET";
            string POST = "POST";

            switch (funcao)
            {
                case FuncaoTransportador.Iniciar:
                    return GET;
                case FuncaoTransportador.Encerrar:
                    return GET;
                case FuncaoTransportador.Reiniciar:
                    return GET;
                case FuncaoTransportador.SalvarConfiguracoes:
                    return POST;
                case FuncaoTransportador.ReinicializacaoNecessaria:
                    return GET;
                default:
                    return "";
            }
        }
    }
}
