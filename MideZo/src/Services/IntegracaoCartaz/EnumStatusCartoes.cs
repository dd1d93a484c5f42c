namespace MideZo.Services.IntegracaoCartaz
{
    /// <summary>
    /// Status of an integracao_cartaz row: waiting to be sent, or sent and redirected to the link
    /// the DS service returned.
    /// </summary>
    public enum EnumStatusCartoes
    {
        AGUARDANDO = 0,
        REDIRECIONADO = 1
    }
}
