/*
 * One line to print, given as a type string and a value string.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class LinhaImpressao
    {
        [DataMember(Name = "type")]
        public string Tipo { get; set; }
        [DataMember(Name = "value")]
        public string Valor { get; set; }
    }
}
