using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
	/// <summary>
	/// Carries the customer's CPF and mobile with the operator code and company number. Both codes
	/// are ints, so unset ones serialize as 0.
	/// </summary>
	[DataContract]
	public class PreCadastroDto
	{
		/// <summary>
		/// Número que identifica o cliente
		/// </summary>
		[DataMember(Name = "cpf")]
		public string Cpf { get; set; }

		/// <summary>
		/// Celular do cliente
		/// </summary>
		[DataMember(Name = "celular")]
		public string Celular { get; set; }

		/// <summary>
		/// Código do operador
		/// </summary>
		[DataMember(Name = "codOperador")]
		public int CodOperador { get; set; }

		/// <summary>
		/// Número da empresa
		/// </summary>
		[DataMember(Name = "nroEmpresa")]
		public int NroEmpresa { get; set; }
	}
}
