/*
 * Data contract for the JSON body that TokenShipaySysauth posts to "pdvsysauth", carrying an
 * access key and a POS product id.
 */
using System.CodeDom;
using System.Runtime.Serialization;

namespace CyviVia.Model.Shipay.Autenticacao
{
    [DataContract]
    internal class SysAuthenticationKeys
    {
        [DataMember(Name = "access_key")]
        public string AcessKey { get; set; }

        [DataMember(Name = "pos_product_id")]
        public string PosProductId { get; set; }
    }
}
