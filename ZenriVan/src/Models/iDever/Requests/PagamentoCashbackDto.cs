/*
 * Request body for a cashback payment, carrying the customer's CPF or CNPJ, a numeric PIN, the
 * amount as a double and the transaction id, under the DataContract names shown.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
	[DataContract]
	public class PagamentoCashbackDto
	{
		/// <summary>
		/// Número que identifica o cliente
		/// </summary>
		[DataMember(Name = "cpfCnpj")]
        public string CpfCnpj { get; set; }

		[DataMember(Name = "pin")]
        public int Pin { get; set; }

		[DataMember(Name = "valor")]
        public double Valor { get; set; }


        [DataMember(Name = "idTransacao")]
        public string IdTransacao { get; set; }
	}
}
