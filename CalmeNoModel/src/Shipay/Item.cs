/*
 * One order line item. DataMember gives the snake_case JSON names, and Required only marks the
 * fields for validation; it does not enforce them on serialization. Quantity is a double, so
 * fractional amounts such as 1.5 fit.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace CalmeNo.Model.Shipay
{
    [DataContract]
    public class Item
    {
        [Required]
        [DataMember(Name = "ean")]
        public String Ean { get; set; }
        [Required]
        [DataMember(Name = "item_title")]
        public String ItemTitle { get; set; }
        [Required]
        [DataMember(Name = "quantity")]
        public double Quantity { get; set; }
        [Required]
        [DataMember(Name = "sku")]
        public String Sku { get; set; }
        [Required]
        [DataMember(Name = "unit_price")]
        public Double UnitPrice { get; set; }
    }
}
