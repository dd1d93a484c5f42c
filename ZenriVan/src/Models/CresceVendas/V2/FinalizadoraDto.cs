/*
 * Data contract for one payment method within a CresceVendas payment: method, value, optional
 * installment count and card BIN.
 */
using ZenriVan.Enums.CresceVendas;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class FinalizadoraDto
    {
        [DataMember(Name = "paymethod")]
        public FinalizadoraCresceVendas IdFinalizadora { get; set; }

        [DataMember(Name = "value")]
        public decimal Valor { get; set; }

        /// <summary>
        /// Nullable, so a payment without installments can leave it unset.
        /// </summary>
        [DataMember(Name = "splits")]
        public int? Parcelas { get; set; }

        [DataMember(Name = "bin")]
        public string Bin { get; set; }
    }
}
