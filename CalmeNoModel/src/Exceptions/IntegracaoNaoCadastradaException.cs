namespace CalmeNo.Exceptions
{
    public class IntegracaoNaoCadastradaException : BusinessException
    {
        public IntegracaoNaoCadastradaException(string nomeIntegracao)
            : base($"Não foi possível encontrar as informações necessarias da integração '{nomeIntegracao}'. Realize a configuração no DorvaTro.")
        {
        }
    }
}
