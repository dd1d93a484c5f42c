/*
 * Describes one payment on a receipt. The profile fills payment_form from the payment type as
 * cash, credit, debit, cashback or other, and fills the acquirer fields from the card brand fields
 * of the source payment.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class PagamentoDto
    {
        [DataMember(Name = "payment_form")]
        public string MetodoPagamento { get; set; }

        [DataMember(Name = "amount")]
        public decimal Valor { get; set; }

        [DataMember(Name = "acquirer_id")]
        public string CodigoAdquirente { get; set; }

        [DataMember(Name = "acquirer_name")]
        public string NomeAdquirente { get; set; }

        [DataMember(Name = "authorizer_id")]
        public string CodigoAutorizador { get; set; }

        [DataMember(Name = "authorizer_name")]
        public string NomeAutorizador { get; set; }

        [DataMember(Name = "instalments")]
        public int Parcelamentos { get; set; }
    }
}
