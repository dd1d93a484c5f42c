/*
 * Receives the getToken JSON reply, whose success and result are copied into the caller's
 * dictionary.
 */
using System.Runtime.Serialization;

namespace DorveTo.Model.Integracoes.Bonds
{
    public class retBondsToken
    {
        [DataMember]
        public  string success { get; set; }

        [DataMember]
        public string result { get; set; }
    }
}
