/*
 * Data contract for the UrlNFCe command result. It maps the JSON keys estado, ambiente, url_qrcode
 * and url_consulta onto state, environment, QR-code URL and query URL.
 */
using System.Runtime.Serialization;

namespace DorveTo.Model.NFCe
{
    [DataContract]
    public class UrlNFCe
    {
        #region campos referentes a retorno do comando [UrlNFCe]
        [DataMember(Name = "estado")]
        public string Estado { get; set; }

        [DataMember(Name = "ambiente")]
        public short Ambiente { get; set; }

        [DataMember(Name = "url_qrcode")]
        public string UrlQrcode { get; set; }

        [DataMember(Name = "url_consulta")]
        public string UrlConsulta { get; set; }

        #endregion
    }
}
