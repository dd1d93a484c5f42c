using ZenriVan.Enums;
using System.Runtime.Serialization;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe que representa um pagamento em um cupom, podendo ser um cartão, em dinheiro,cartao presente ou vale compras.
    /// </summary>
    public class Pagamento
    {
        /// <summary>
        /// Tipo do pagamento.
        /// </summary>
        public TipoPagamento TipoPagamento { get; set; }
        /// <summary>
        /// Valor pago no pagamento.
        /// </summary>
        [DataMember(Name = "amount")]
        public decimal Valor { get; set; }

        /// <summary>
        /// Codigo da bandeira do cartao do pagamento. Somente cartao de credito e debito.
        /// </summary>
        [DataMember(Name = "acquirer_id")]
        public string CodigoBandeira { get; set; }

        /// <summary>
        /// Bin do cartao do pagamento. Somente cartao de credito e debito.
        /// </summary>
        public string Bin { get; set; }

        /// <summary>
        /// Nome da bandeira do cartao do pagamento . Somente cartao de credito e debito.
        /// </summary>
        [DataMember(Name = "acquirer_name")]
        public string NomeBandeira { get; set; }

        /// <summary>
        /// Codigo da autorizadora do cartao do pagamento . Somente cartao de credito e debito.
        /// </summary>
        [DataMember(Name = "authorizer_id")]
        public string CodigoAutorizador { get; set; }

        /// <summary>
        /// Nome da autorizadora do cartao do pagamento . Somente cartao de credito e debito.
        /// </summary>
        [DataMember(Name = "authorizer_name")]
        public string NomeAutorizador { get; set; }

        /// <summary>
        /// Parcelamentos do cartao do pagament. Somente cartao de credito e debito.
        /// </summary>
        [DataMember(Name = "instalments")]
        public int Parcelamentos { get; set; }
    }
}
