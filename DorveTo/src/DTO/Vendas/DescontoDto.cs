using Newtonsoft.Json;
using System;
using System.Runtime.Serialization;
using EvneNex.Data;
using EvneNex.Model;

namespace DorveTo.DTO.Vendas
{
    /// <summary>
    /// Estrutura de retorno de informações/log
    /// </summary>
    [DataContract]
    public class DescontoDto
    {
        /// <summary>
        /// Nº da loja
        /// </summary>
        [DataMember(Name = "loja")]
        public short Loja { get; set; }

        /// <summary>
        /// Retorna valor do campo [rv] do XML
        /// </summary>
        [DataMember(Name = "rv")]
        public int Rv { get; set; }

        /// <summary>
        /// Retorna valor do campo [nitem] do XML
        /// </summary>
        [DataMember(Name = "nitem")]
        public int NItem { get; set; }

        /// <summary>
        /// Retorna valor do campo [id_desconto_pdv] do XML
        /// </summary>
        [DataMember(Name = "id_desconto_pdv")]
        public int IdDescontoPdv { get; set; }

        /// <summary>
        /// Retorna valor do campo [data] do XML
        /// </summary>
        [DataMember(Name = "data")]
        public DateTime Data { get; set; }

        /// <summary>
        /// Retorna valor do campo [caixa] do XML
        /// </summary>
        [DataMember(Name = "caixa")]
        public string Caixa { get; set; }

        /// <summary>
        /// Retorna valor do campo [cod_prod] do XML
        /// </summary>
        [DataMember(Name = "cod_prod")]
        public int CodProd { get; set; }

        /// <summary>
        /// Retorna valor do campo [valor] do XML
        /// </summary>
        [DataMember(Name = "valor")]
        public decimal ValorDesconto { get; set; }

        /// <summary>
        /// Retorna valor do campo [tipo_desconto] do XML
        /// </summary>
        [DataMember(Name = "tipo_desconto")]
        public int TipoDesconto { get; set; }

        /// <summary>
        /// Retorna valor do campo [tipo_pm] do XML
        /// </summary>
        [DataMember(Name = "tipo_pm")]
        public int TipoPm { get; set; }

        /// <summary>
        /// Retorna valor do campo [cod_promo] do XML
        /// </summary>
        [DataMember(Name = "cod_promo")]
        public int CodPromo { get; set; }

        /// <summary>
        /// Retorna valor do campo [quantidade_item] do XML
        /// </summary>
        [DataMember(Name = "quantidade_item")]
        public decimal QtdItem { get; set; }

        /// <summary>
        /// Retorna valor do campo [serie] do XML
        /// </summary>
        [DataMember(Name = "serie")]
        public string Serie { get; set; }

        /// <summary>
        /// Retorna valor do campo [opr] do XML
        /// </summary>
        [DataMember(Name = "opr")]
        public int Opr { get; set; }

        /// <summary>
        /// Retorna valor do campo [codbarra] do XML
        /// </summary>
        [DataMember(Name = "codbarra")]
        public string CodigoBarras { get; set; }

        /// <summary>
        /// Retorna valor do campo [vlr_desc_aplicado] do XML
        /// </summary>
        [DataMember(Name = "vlr_desc_aplicado")]
        public decimal VlrDescAplicado { get; set; }

        /// <summary>
        /// Retorna valor do campo [codigo_desconto_integracao] do XML
        /// </summary>
        [DataMember(Name = "codigo_desconto_integracao")]
        public string CodeDescontoIntegracao { get; set; }
        /// <summary>
        /// Retorna valor do campo [quantidade_item_desconto] do XML
        /// </summary>
        [DataMember(Name = "quantidade_item_desconto")]
        public decimal QtdItemDesc { get; set; }
        ///<summary>
        ///Retorna valor do campo [codigo_motivo_desconto] do XML
        /// </summary>
        [DataMember(Name = "codigo_motivo_desconto")]
        public int CodMotivoDesc { get; set; }
    }
}
