/*
 * Cashback cancellation payload that pairs a CPF/CNPJ with a transaction id, on top of the members
 * it inherits from GenericResponse.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Requests
{
    public class CancelamentoCashbackDto : GenericResponse
    {
        [DataMember(Name = "cpfCnpj")]
        public string CpfCnpj { get; set; }

        [DataMember(Name = "idTransacao")]
        public string IdTransacao { get; set; }
    }
}
