/*
 * Declares localized error messages; only the database-connection message is exposed.
 */
namespace ZenriVan.Locales.geral
{
    public interface  IMensagensErros
    {
        string MENSAGEM_ERRO_CONEXAO_BANCO { get; }
        
        
    }
}
