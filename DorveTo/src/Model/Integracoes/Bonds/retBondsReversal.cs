/*
 * Receives the JSON reply to a registerReversal call, from which only success is read.
 */
using System.Runtime.Serialization;

namespace DorveTo.Model.Integracoes.Bonds
{
    public class retBondsReversal
    {
        [DataMember]
        public string success { get; set; }
        
        [DataMember]
        public string token { get; set; }
    }
}
