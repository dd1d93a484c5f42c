using ZenriVan.Enums;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
	/// <summary>
	/// Quantidade is a double, so fractional quantities such as 0.75 are allowed. Descontos is
	/// typed object: Newtonsoft writes whatever runtime value it holds.
	/// </summary>
	[DataContract]
	public class ProdutoDto
    {
		/// <summary>
		/// Código do produto
		/// </summary>
		[DataMember(Name = "CodigoProduto")]
		public double CodigoProduto { get; set; }

		/// <summary>
		/// Sequência do item
		/// </summary>
		[DataMember(Name = "SeqItem")]
		public int SeqItem { get; set; }

		/// <summary>
		/// Quantidade do produto
		/// </summary>
		[DataMember(Name = "Quantidade")]
		public double Quantidade { get; set; }

		/// <summary>
		/// Preço unitário do produto
		/// </summary>
		[DataMember(Name = "PrecoUnitario")]
		public double PrecoUnitario { get; set; }

		/// <summary>
		/// Código de Acesso (GTIN) do produto
		/// </summary>
		[DataMember(Name = "CodigoAcesso")]
		public string CodigoAcesso { get; set; }

		/// <summary>
		/// Se o produto é promocional
		/// </summary>
		[DataMember(Name = "Promocional")]
		public bool Promocional { get; set; }		
		
		/// <summary>
		/// Descontos do produto
		/// </summary>
		[DataMember(Name = "Descontos")]
		public object Descontos { get; set; }
	}
}
