using SimpleInjector;
using AutoMapper;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Services;
using ZenriVan.Enums;

namespace ZenriVan.Models.iDever.Requests
{
    /// <summary>
    /// Contém a estrutura de um item de Cupom
    /// </summary>
    [DataContract]
    public class CupomItemDto
    {
        /// <summary>
        /// Código de barras do item vendido
        /// </summary>
        [DataMember(Name = "codigoAcesso")]
        public string CodigoAcesso { get; set; }

        /// <summary>
        /// Descrição do produto do item
        /// </summary>
        [DataMember(Name = "nomeProduto")]
        public string NomeProduto { get; set; }

        /// <summary>
        /// Valor de custo do produto do item
        /// </summary>
        [DataMember(Name = "vlrCusto")]
        public decimal VlrCusto { get; set; }

        /// <summary>
        /// Valor original do produto do item
        /// </summary>
        [DataMember(Name = "vlrUnitario")]
        public decimal VlrUnitario { get; set; }

        /// <summary>
        /// Quantidade vendida do produto do item
        /// </summary>
        [DataMember(Name = "qtd")]
        public int Qtd { get; set; }

        /// <summary>
        /// Valor de desconto aplicado ao produto do item
        /// </summary>
        [DataMember(Name = "vlrDesconto")]
        public decimal VlrDesconto { get; set; }

        /// <summary>
        /// Valor total do produto do item
        /// </summary>
        [DataMember(Name = "vlrTotal")]
        public decimal VlrTotal { get; set; }

        /// <summary>
        /// Descontos aplicados no item do cupom
        /// </summary>
        [DataMember(Name = "descontos")]
        public List<Desconto> Descontos { get; set; }

        /// <summary>
        /// Contém a estrutura de um desconto aplicado em um item de Cupom
        /// </summary>
        [DataContract]
        public class Desconto
        {
            /// <summary>
            /// Tipo do desconto aplicado no item do cupom
            /// </summary>
            [DataMember(Name = "tipo")]
            public string Tipo { get; set; }

            /// <summary>
            /// Valor do desconto aplicado no item do cupom
            /// </summary>
            [DataMember(Name = "valor")]
            public decimal Valor { get; set; }

        }
    }
	/// <summary>
	/// Sends a single receipt together with the label of where it came from. CupomRetaguardaDto
	/// instead sends several receipts under one shared origin.
	/// </summary>
	public class CupomPdvDto
	{
		/// <summary>
		/// Origem do cupom a ser exportado
		/// </summary>
		[DataMember(Name = "origem")]
		public string Origem { get; set; }

		/// <summary>
		/// Cupom a ser exportado
		/// </summary>
		[DataMember(Name = "cupom")]
		public CupomDto Cupom { get; set; }
	}
	/// <summary>
	/// Batch form of CupomPdvDto. Every receipt in ListaCupons shares the single Origem value, so
	/// receipts from different origins need separate requests.
	/// </summary>
	public class CupomRetaguardaDto
	{
		/// <summary>
		/// Origem dos cupons a serem exportados
		/// </summary>
		[DataMember(Name = "origem")]
		public string Origem { get; set; }

		/// <summary>
		/// Lista cupoms a serem exportados
		/// </summary>
		[DataMember(Name = "listaCupons")]
		public List<CupomDto> ListaCupons { get; set; }
	}
}
