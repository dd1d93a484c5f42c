/*
 * Data classes for a token exchange. clsToken holds nLojaNFCe, codigoAcesso and senhaAcesso
 * together with a clsRetToken reply, whose content carries the token, user and partner ids,
 * validity strings and lists of contact ids.
 */
using System.Collections.Generic;

namespace DorveTo.RenneTra
{
    /// <summary>
    /// Pairs a response text with a numeric status code, and because it has no access modifier it
    /// is internal to the assembly.
    /// </summary>
    class GEDRetorno
    {
        public string Retorno { get; set; }
        public long NumStatusCode { get; set; }
    }


    public class clsToken
    {
        public int nLojaNFCe { get; set; }
        public string codigoAcesso { get; set; }
        public string senhaAcesso { get; set; }
        public clsRetToken clsRetToken { get; set; }

    }
    public class clsRetToken
    {
        public Content content { get; set; }

        public clsRetToken()
        {
            new Content();
        }
    }

    public class Content
    {
        public string token { get; set; }
        public int idUsuario { get; set; }
        public int idParceiro { get; set; }
        public string nome { get; set; }
        public string email { get; set; }
        public string idEmpresa { get; set; }
        /// <summary>
        /// Validity and expiry times are kept as strings, so no date parsing happens in these
        /// classes.
        /// </summary>
        public string validoDe { get; set; }
        public string validoAte { get; set; }
        public contatos contatos { get; set; }
        public string expiraEm { get; set; }

        public Content()
        {
            new contatos();
        }
    }

    public class contatos
    {
        public List<int> forncedores { get; set; }
        public List<int> clientes { get; set; }
    }
}
