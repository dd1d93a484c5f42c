/*
 * Cashback redemption reply with the remaining balance and the transaction id.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    public class PagamentoCashbackResponse
    {
        [DataMember(Name = "saldoRestante")]
        public double SaldoRestante { get; set; }

        [DataMember(Name = "idTransacao")]
        public string IdTransacao { get; set; }
    }
}
