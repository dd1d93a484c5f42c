/*
 * One entry with a long Id, a description and a Porta string; each DataMember name equals its
 * property name, so serialized names match the C# ones.
 */
using System.Runtime.Serialization;

namespace MideZo.Models.Geral
{
    public class MEtiquetas
    {
        [DataMember(Name = "Id")]
        public long Id { get; set; }
        [DataMember(Name = "Descricao")]
        public string Descricao { get; set; }
        [DataMember(Name = "Porta")]
        public string Porta { get; set; }
    }
}
