/*
 * Plain data holder for a transaction id, a message text and a status code kept as a string.
 */
namespace DorveTo.Model.Integracoes
{
    public class retIntegracao
    {
        public long id_transaction { get; set; }
        public string mensagem { get; set; }
        public string status_code { get; set; }
    }
}
