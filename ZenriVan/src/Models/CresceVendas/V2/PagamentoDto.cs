/*
 * CresceVendas payment payload: coupon identifier, total, date and the list of payment methods.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class PagamentoDto
    {
        [DataMember(Name = "coupon")] public string Coupon { get; set; }

        [DataMember(Name = "total")] public decimal Total { get; set; }

        [DataMember(Name = "paymethods")] public List<FinalizadoraDto> Finalizadoras { get; set; }

        [DataMember(Name = "date")] public DateTime Data { get; set; }
    }
}
