using Newtonsoft.Json;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
	/// <summary>
	/// Newtonsoft.Json leaves Valor out, because JsonIgnore takes precedence over its DataMember
	/// name.
	/// </summary>
	[DataContract]
	public class DescontoDto
	{
		/// <summary>
		/// Código de barras do item e que recebeu o desconto
		/// </summary>
		[DataMember(Name = "code")]
		public string Codigo { get; set; }

		/// <summary>
		/// Quantidade do item e que recebeu o desconto
		/// </summary>
		[DataMember(Name = "quantity")]
		public decimal Quantity { get; set; }

		/// <summary>
		/// Valor total do desconto
		/// </summary>
		[JsonIgnore]
		[DataMember(Name = "value")]
		public decimal Valor { get; set; }

	}
}
