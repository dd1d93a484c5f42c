/*
 * Receipt payload made of header fields, CupomItemDto items, payment lines, vouchers and fiscal
 * identifiers, each bound to the key named in its DataMember attribute. Nested contracts describe
 * payment entries, used vouchers and form answers. ConclusaoVendaDto also reuses VoucherUtilizado,
 * so changes to it affect both payloads.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
    [DataContract]
    public class CupomDto
    {
        [DataMember(Name = "dtaCupom")]
        public DateTime DtaCupom { get; set; }
        
        [DataMember(Name = "canal")]
        public string Canal { get; set; }
        
        [DataMember(Name = "cupomItem")]
        public List<CupomItemDto> CupomItem { get; set; }
        
        [DataMember(Name = "identEmpresa")]
        public int IdentEmpresa { get; set; }
        
        /// <summary>
        /// Unlike the other int members, NroNf and SerieNf are nullable, so they can stay unset
        /// instead of defaulting to zero.
        /// </summary>
        [DataMember(Name = "nroNf")]
        public int? NroNf { get; set; }
        
        [DataMember(Name = "serieNf")]
        public int? SerieNf { get; set; }
        
        [DataMember(Name = "cpfCnpj")]
        public string CpfCnpj { get; set; }
        
        [DataMember(Name = "identCupom")]
        public string IdentCupom { get; set; }
        
        [DataMember(Name = "operacao")]
        public string Operacao { get; set; }
        
        /// <summary>
        /// Each entry carries its own Valor. Nothing in this class ties the entries to a total.
        /// </summary>
        [DataMember(Name = "formasPagamento")]
        public List<FormaPagamentoDados> FormasPagamento { get; set; }
        
        [DataMember(Name = "operador")]
        public string Operador { get; set; }
        
        [DataMember(Name = "codInternoOperador")]
        public int CodInternoOperador { get; set; }
        
        [DataMember(Name = "processouDesconto")]
        public bool ProcessouDesconto { get; set; }
        
        [DataMember(Name = "tipoDoc")]
        public string TipoDoc { get; set; }
        
        [DataMember(Name = "nroPDV")]
        public int NroPDV { get; set; }
        
        [DataMember(Name = "voucherAplicadoCompra")]
        public string VoucherAplicadoCompra { get; set; }
        
        [DataMember(Name = "vouchersUtilizados")]
        public List<VoucherUtilizado> VouchersUtilizados { get; set; }

        /// <summary>
        /// OutrosAcrescimos is decimal while Troco and FormaPagamentoDados.Valor are double.
        /// Arithmetic that mixes them needs an explicit cast, because C# has no implicit conversion
        /// between decimal and double.
        /// </summary>
        [DataMember(Name = "outrosAcrescimos")]
        public decimal OutrosAcrescimos { get; set; }

        [DataMember(Name = "troco")]
        public double Troco { get; set; }

        [DataMember(Name = "nroExtrato")]
        public string NroExtrato { get; set; }

        [DataMember(Name = "nroSat")]
        public string NroSat { get; set; }

        [DataMember(Name = "nroChave")]
        public string NroChave { get; set; }

        /// <summary>
        /// Uses the same "cupomDigital" key and bool type as ConclusaoVendaDto.
        /// </summary>
        [DataMember(Name = "cupomDigital")]
        public bool CupomDigital { get; set; }

        /// <summary>
        /// One answer, linked to its question by IdQuestao and holding the answer as text.
        /// </summary>
        [DataContract]
        public class RespostaDados
        {
            [DataMember(Name = "idQuestao")]
            public int IdQuestao { get; set; }
            
            [DataMember(Name = "resposta")]
            public string Resposta { get; set; }
        }

        /// <summary>
        /// Groups RespostaDados answers under a single form id.
        /// </summary>
        [DataContract]
        public class Formulario
        {
            [DataMember(Name = "idFormulario")]
            public int IdFormulario { get; set; }
            
            [DataMember(Name = "respostas")]
            public List<RespostaDados> Respostas { get; set; }
        }

        /// <summary>
        /// One payment line: the method as text, its amount, and a numeric internal code.
        /// </summary>
        [DataContract]
        public class FormaPagamentoDados
        {
            [DataMember(Name = "formaPagamento")]
            public string FormaPagamento { get; set; }
            
            [DataMember(Name = "valor")]
            public double Valor { get; set; }
            
            [DataMember(Name = "codigoInterno")]
            public int CodigoInterno { get; set; }
        }

        /// <summary>
        /// A voucher code together with the promotion id it belongs to.
        /// </summary>
        [DataContract]
        public class VoucherUtilizado
        {
            [DataMember(Name = "idPromocao")]
            public int IdPromocao { get; set; }
            
            [DataMember(Name = "voucher")]
            public string Voucher { get; set; }
        }
    }
}
