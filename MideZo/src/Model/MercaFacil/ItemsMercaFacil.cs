/*
 * Describes one line item of a coupon as a data contract: product name and codes, unit value,
 * quantity, totals before and after discount, and a category branch.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class ItemsMercaFacil
    {
        [DataMember(Name = "product_name")]
        public string ProductName { get; set; }


        [DataMember(Name = "sku")]
        public string Sku { get; set; }


        [DataMember(Name = "ean")]
        public string Ean { get; set; }


        [DataMember(Name = "unit_value")]
        public decimal UnitValue { get; set; }

        [DataMember(Name = "quantity")]
        public decimal Quantity { get; set; }

        [DataMember(Name = "total_value")]
        public decimal TotalValue { get; set; }

        [DataMember(Name = "total_value_with_discount")]
        public decimal TotalValueWithDiscount { get; set; }


        /// <summary>
        /// Unlike the coupon's lists, nothing initializes this one, so it stays null until a caller
        /// sets it.
        /// </summary>
        [DataMember(Name = "category_branch")]
        public IList<string> CategoryBranch { get; set; }
    }
}
