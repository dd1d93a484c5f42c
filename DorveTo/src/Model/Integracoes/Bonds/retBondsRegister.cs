/*
 * Receives the JSON reply to a registerPurchase call, from which EnviaRequisicaoPOST reads success
 * and the nested transaction id.
 */
using System.Runtime.Serialization;

namespace DorveTo.Model.Integracoes.Bonds
{
    public class retBondsRegister
    {
        [DataMember]
        public string success { get; set; }
        
        [DataMember]
        public retResultTransacion result { get; set; }
        
        [DataMember]
        public string token { get; set; }
    }
}
