/*
 * One email entry with its id, a type label and the address text.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class EmailResponse
    {
        [DataMember(Name = "idEmailUrl")]
        public int IdEmailUrl { get; set; }

        [DataMember(Name = "tipo")]
        public string Tipo { get; set; }

        [DataMember(Name = "emailUrl")]
        public string EmailUrl { get; set; }  
    }
}
