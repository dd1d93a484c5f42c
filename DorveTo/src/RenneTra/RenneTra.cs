/*
 * Plain property classes. RenneTra and RenneTraSubst hold an XML document in conteudoXML together
 * with an event code, a file name and an async flag, and RenneTraRetProt wraps a protocolo string
 * inside content.
 */
namespace DorveTo.RenneTra
{
    public class RenneTra
    {
        public int evento { get; set; }
        public string nomeArquivo { get; set; }
        public bool async { get; set; }
        public string conteudoXML { get; set; }
    }

    /// <summary>
    /// Carries the same fields as RenneTra plus chaveAcessoContingencia.
    /// </summary>
    public class RenneTraSubst
    {
        public string chaveAcessoContingencia { get; set; }
        public int evento { get; set; }
        public bool async { get; set; }
        public string nomeArquivo { get; set; }
        public string conteudoXML { get; set; }
    }



    public class ContentRetProt
    {
        public string protocolo { get; set; }
    }

    public class RenneTraRetProt
    {
        public ContentRetProt content { get; set; }
    }
}
