/*
 * Data contract that both token classes deserialize authentication replies into, reading the
 * access token and the refresh token.
 */
using System.Runtime.Serialization;

namespace CyviVia.Model.Shipay.Autenticacao
{
    [DataContract]
    internal class TokenResponse
    {
        [DataMember(Name="access_token")]
        public string AccessToken { get; set; }

        [DataMember(Name="refresh_token")]
        public string RefreshToken { get; set; }
    }
}
