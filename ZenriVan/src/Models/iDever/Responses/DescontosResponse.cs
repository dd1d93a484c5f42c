/*
 * Discount reply that holds per-product results in DescontoProdutoResponse, customer and operator
 * messages, used vouchers, and a whole-purchase discount given both as an amount and as a
 * percentage.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class DescontosResponse : GenericResponse
    {
        /// <summary>
        /// Private, so code outside this class cannot read the id, even though the attribute names
        /// it for binding.
        /// </summary>
        [DataMember(Name = "id")]
        private string Id { get; set; }

        [DataMember(Name = "descontosDeProdutos")]
        public List<DescontoProdutoResponse> DescontosDeProdutos { get; set; }

        [DataMember(Name = "mensagemCliente")]
        public string MensagemCliente { get; set; }

        [DataMember(Name = "mensagemOperador")]
        public string MensagemOperador { get; set; }
        
        [DataMember(Name = "vouchersUtilizados")]
        public List<object> VouchersUtilizados { get; set; }
        
        /// <summary>
        /// The amount and the percentage are separate fields, and neither is computed from the
        /// other here.
        /// </summary>
        [DataMember(Name = "descontoCompraValor")]
        public double DescontoCompraValor { get; set; }

        [DataMember(Name = "descontoCompraPercentual")]
        public double DescontoCompraPercentual { get; set; }
        
        [DataMember(Name = "voucherAplicadoCompra")]
        public string VoucherAplicadoCompra { get; set; }
    }
}
