/*
 * Sale completion payload: Rv, date, Caixa, the digital receipt flag, the applied voucher, and the
 * lists of used vouchers and discounts.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
    public class ConclusaoVendaDto
    {
        [DataMember(Name = "rv")]
        public string Rv { get; set; }

        [DataMember(Name = "data")]
        public DateTime Data { get; set; }

        [DataMember(Name = "caixa")]
        public int Caixa { get; set; }

        [DataMember(Name = "cupomDigital")]
        public bool CupomDigital { get; set; }

        [DataMember(Name = "voucherAplicadoCompra")]
        public string VoucherAplicadoCompra { get; set; }

        /// <summary>
        /// Reuses the nested VoucherUtilizado from CupomDto, so changing that class also changes
        /// the shape of this payload.
        /// </summary>
        [DataMember(Name = "vouchersUtilizados")]
        public List<CupomDto.VoucherUtilizado> VouchersUtilizados { get; set; }
        
        [DataMember(Name = "descontos")]
        public List<CupomItemDto.Desconto> Descontos { get; set; }
    }
}
