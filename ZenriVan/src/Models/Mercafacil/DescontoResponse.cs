/*
 * Holds a discount reply as a JSON contract on top of GenericResponse. It has a loyalty flag,
 * per-item discounts, an overall discount and a payment discount in the same shape, lines to
 * print, and the request id and time.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class DescontoResponse : GenericResponse
    {
        [DataMember(Name = "loyalty")]
        public bool Loyalty { get; set; }
        [DataMember(Name = "items")]
        public List<ItemDesconto> Itens { get; set; }
        [DataMember(Name = "absolute")]
        public DescontoAbsoluto DescontoAbsoluto { get; set; }
        [DataMember(Name = "payment_discount")]
        public DescontoAbsoluto DescontoPagamento { get; set; }
        [DataMember(Name = "printer_lines")]
        public List<LinhaImpressao> LinhasImpressao { get; set; }
        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }
        [DataMember(Name = "datetime")]
        public DateTime Data { get; set; }
    }
}
