/*
 * Data contract for an OAuth token response, mapping access_token, refresh_token and expires_in
 * onto properties.
 */
using System.Runtime.Serialization;

namespace MideZo.Model
{
    [DataContract]
    public class Oauth
    {
        [DataMember(Name = "access_token")]
        public string AccessToken { get; set; }
        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }
        [DataMember(Name = "expires_in")]
        public long ExpiresIn { get; set; }
    }
}
