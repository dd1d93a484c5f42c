/*
 * Holds the transaction id nested under result in a purchase-registration reply.
 */
using System.Runtime.Serialization;

namespace DorveTo.Model.Integracoes.Bonds
{
    public class retResultTransacion
    {
        [DataMember]
        public string bonds_transaction_id { get; set; }
    }
}
