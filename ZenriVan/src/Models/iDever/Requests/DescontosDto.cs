using ZenriVan.Enums;
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
	/// <summary>
	/// JSON names here are PascalCase, matching the property names. NroCupom and NroPDV are
	/// doubles, so Newtonsoft writes a number such as 15 as 15.0.
	/// </summary>
	[DataContract]
	public class DescontosDto
	{
		/// <summary>
		/// Vouchers informados
		/// </summary>
		[DataMember(Name = "Vouchers")]
		public List<string> Vouchers { get; set; }

		/// <summary>
		/// Produtos do cupom
		/// </summary>
		[DataMember(Name = "Produtos")]
		public List<ProdutoDto> Produtos { get; set; }

		/// <summary>
		/// Identificação da empresa
		/// </summary>
		[DataMember(Name = "IdentEmpresa")]
		public string IdentEmpresa { get; set; }

		/// <summary>
		/// Número do cupom
		/// </summary>
		[DataMember(Name = "NroCupom")]
		public double NroCupom { get; set; }

		/// <summary>
		/// Número do pdv
		/// </summary>
		[DataMember(Name = "NroPDV")]
		public double NroPDV { get; set; }

		/// <summary>
		/// Data do cupom 
		/// </summary>
		[DataMember(Name = "DtaCupom")]
		public DateTime DtaCupom { get; set; }

		/// <summary>
		/// Tag
		/// </summary>
		[DataMember(Name = "Tag")]
		public string Tag { get; set; }
	}
}
