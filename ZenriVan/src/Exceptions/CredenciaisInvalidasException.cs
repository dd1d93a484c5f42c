/*
 * Business exception for stored credentials that could not be validated. Its message is the fixed
 * text with {integracao} replaced by the enum member's name, e.g. "CRESCEVENDAS".
 */
using ZenriVan.Enums;

namespace ZenriVan.Exceptions
{
    class CredenciaisInvalidasException : BusinessException
    {
        private const string MESSAGE = "Não foi possível validar as credenciais cadastradas da integração \"{integracao}\". Realize a correção no DorvaTro.";

        public CredenciaisInvalidasException(TipoIntegracao integracao) : base(MensagemIntegracao(integracao.ToString()))
        { }

        private static string MensagemIntegracao(string nomeIntegracao) => MESSAGE.Replace("{integracao}", nomeIntegracao);
    }
}
