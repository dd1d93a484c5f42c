/*
 * Data contract for the JSON body that GerarNovos in TokenShipayAuth posts to "pdvauth". It pairs
 * an access key, a client id and a secret key under snake_case names.
 */
using Newtonsoft.Json;
using System.CodeDom;
using System.Runtime.Serialization;
using System.Web.Http.Hosting;

namespace CyviVia.Model.Shipay.Autenticacao
{
    [DataContract]
    public class AuthenticationKeys
    {
        [DataMember(Name = "access_key")]
        public string AcessKey { get; set; }

        [DataMember(Name = "client_id")]
        public string ClientId { get; set; }

        [DataMember(Name = "secret_key")]
        public string SecretKey { get; set; }
    }
}
