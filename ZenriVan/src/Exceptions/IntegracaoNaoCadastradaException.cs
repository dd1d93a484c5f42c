/*
 * Business exception for an integration whose configuration was not found. The given name replaces
 * {integracao} in the fixed message; string.Replace with a null name removes the placeholder
 * instead.
 */
namespace ZenriVan.Exceptions
{
    public class IntegracaoNaoCadastradaException : BusinessException
    {
        private const string MESSAGE = "Não foi possível encontrar as informações necessarias da integração '{integracao}'. Realize a configuração no DorvaTro.";

        public IntegracaoNaoCadastradaException(string nomeIntegracao) : base(MensagemIntegracao(nomeIntegracao))
        {
        }

        private static string MensagemIntegracao(string nomeIntegracao) => MESSAGE.Replace("{integracao}", nomeIntegracao);
    }
}
