using Newtonsoft.Json;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
	/// <summary>
	/// Descontos das Lojas
	/// </summary>
	public class DescontosLoja
	{
		/// <summary>
		/// Admin user
		/// </summary>
		[DataMember(Name = "admin_user")]
		public Dictionary<string, string> AdminUser { get; set; }

		/// <summary>
		/// Lojas
		/// </summary>
		[DataMember(Name = "stores")]
		public List<Dictionary<string, string>> Lojas => new List<Dictionary<string, string>> { AdminUser };

		/// <summary>
		/// Promocao
		/// </summary>
		public Promocao Promocao { get; set; }
	}

}
