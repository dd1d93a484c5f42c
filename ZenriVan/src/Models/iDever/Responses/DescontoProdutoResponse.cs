/*
 * Discount result for one item: sequence, code, access code, discounted unit price and discounted
 * quantity, plus untyped voucher and activation lists.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class DescontoProdutoResponse
    {
        [DataMember(Name = "seqItem")]
        public int SeqItem { get; set; }

        /// <summary>
        /// Codigo is a double, not an int or string, so product codes are held as floating point
        /// values.
        /// </summary>
        [DataMember(Name = "codigo")]
        public double Codigo { get; set; }

        [DataMember(Name = "codigoAcesso")]
        public string CodigoAcesso { get; set; }

        [DataMember(Name = "precoUnitarioComDesconto")]
        public double PrecoUnitarioComDesconto { get; set; }

        [DataMember(Name = "quantidadeComDesconto")]
        public double QuantidadeComDesconto { get; set; }

        /// <summary>
        /// The elements are typed object, so code that reads them must cast or inspect each one
        /// itself.
        /// </summary>
        [DataMember(Name = "vouchersUtilizados")]
        public List<object> VouchersUtilizados { get; set; }

        [DataMember(Name = "ativacoesUtilizadas")]
        public List<object> AtivacoesUtilizadas { get; set; }
    }
}
