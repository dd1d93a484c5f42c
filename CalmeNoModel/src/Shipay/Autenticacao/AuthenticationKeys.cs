/*
 * Data contracts that give the JSON field names for the two authentication request bodies and for
 * the token reply. TokenBuilder carries the register id and branch number that pick a terminal's
 * stored token row.
 */
using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Web;

namespace CalmeNo.Model.Shipay.Autenticacao
{
    [DataContract]
    public class AuthenticationKeys
    {
        /// <summary>
        /// In the terminal request, access_key is filled from the integration's ClientId, while
        /// client_id below gets the per-register id.
        /// </summary>
        [DataMember(Name = "access_key")]
        public String AcessKey { get; set; }

        [DataMember(Name = "client_id")]
        public String ClientId { get; set; }

        [DataMember(Name = "secret_key")]
        public String SecretKey { get; set; }
    }

    /// <summary>
    /// Request body for the system-level token, sent with fixed values.
    /// </summary>
    [DataContract]
    class SysAuthenticationKeys
    {
        [DataMember(Name = "access_key")]
        public String AcessKey { get; set; }

        [DataMember(Name = "pos_product_id")]
        public String PosProductId { get; set; }
    }

    public class TokenBuilder
    {
        /// <summary>
        /// The register id comes first and the branch second, the reverse of the property order.
        /// </summary>
        public TokenBuilder(String caixa, Int32 filial)
        {
            Filial = filial;
            Caixa = caixa;
        }
        public Int32 Filial { get; set; }

        public String Caixa { get; set; }
    }

    /// <summary>
    /// Both the token request and the refresh parse into this type; expiry is worked out locally.
    /// </summary>
    [DataContract]
    class TokenResponse
    {
        [DataMember(Name = "access_token")]
        public String AccessToken { get; set; }

        [DataMember(Name = "refresh_token")]
        public String RefreshToken { get; set; }
    }
}
