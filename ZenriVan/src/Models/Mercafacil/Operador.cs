/*
 * Describes one operator as a JSON contract; the operator list queries fill only id, document
 * number and name, leaving birth date and gender null.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class Operador
    {
        [DataMember(Name = "birth_date")]
        public string DataNascimento { get; set; }
        [DataMember(Name = "document_no")]
        public string CPF { get; set; }
        [DataMember(Name = "gender")]
        public string Gender { get; set; }
        [DataMember(Name = "id")]
        public string Codigo { get; set; }
        [DataMember(Name = "name")]
        public string Nome { get; set; }
    }
}
