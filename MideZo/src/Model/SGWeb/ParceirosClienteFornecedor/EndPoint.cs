/*
 * Relative route templates for partner calls. Routes containing {0} need that placeholder filled,
 * for example through string.Format, before use; the others are used as they stand.
 */
namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    public class EndPoint
    {
        public const string GET_PARCEIROS = "/cadastros/parceiros/{0}";
        public const string PUT_PARCEIROS = "/cadastros/parceiros/{0}";
        public const string DELETE_PARCEIROS = "/cadastros/parceiros/{0}";
        public const string POST_PARCEIROS = "/cadastros/parceiros";
        public const string POST_PARCEIROS_PESQUISA = "/cadastros/parceiros/pesquisa";
        public const string POST_PARCEIROS_INCLUIR_CONTATO = "/cadastros/parceiros/{0}/contatos/incluir";
    }
}
