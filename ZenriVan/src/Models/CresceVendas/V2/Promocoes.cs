using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
	/// <summary>
	/// Descontos das Lojas
	/// </summary>
	[DataContract]
	public class DescontosLojaDto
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

		[DataMember(Name = "schedule")]
		public IntervaloDesconto Intervalo { get; set; }

		/// <summary>
		/// Descontos dos produtos
		/// </summary>
		[DataMember(Name = "discounts")]
		public List<ProdutoDesconto> Descontos { get; set; }
	}

	/// <summary>
	/// Same schedule and discounts as DescontosLojaDto, but without store or admin data.
	/// </summary>
	[DataContract]
	public class Promocao
	{
		/// <summary>
		/// Período de vigência dos descontos
		/// </summary>
		[DataMember(Name = "schedule")]
		public IntervaloDesconto Intervalo { get; set; }

		/// <summary>
		/// Descontos dos produtos
		/// </summary>
		[DataMember(Name = "discounts")]
		public List<ProdutoDesconto> Descontos { get; set; }

		/// <summary>
		/// Has no DataMember, so under DataContract it is neither written nor read.
		/// </summary>
		public DateTime DataCadastro { get; set; }
	}

	/// <summary>
	/// Nothing here checks that Fim falls on or after Inicio.
	/// </summary>
	[DataContract]
	public class IntervaloDesconto
	{
		[DataMember(Name = "initial")]
		public DateTime Inicio { get; set; }

		[DataMember(Name = "final")]
		public DateTime Fim { get; set; }
	}
}
