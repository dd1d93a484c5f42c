using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
	/// <summary>
	/// Uses DescontoDRO, so each discount's value is read as well.
	/// </summary>
	[DataContract]
	public class ConclusaoVenda
	{
		/// <summary>
		/// Lista de descontos aplicados para um cliente.
		/// </summary>
		[DataMember(Name = "discounts")]
		public List<DescontoDRO> Descontos { get; set; }
	}
}
