/*
 * Describes one output device by the HostNameMaquina and NomeImpressora strings, with an int Id,
 * an Ativo flag, a description and an UltimoStatus string. DataMember names mirror the property
 * names.
 */
using System.Runtime.Serialization;

namespace MideZo.Models.Geral
{
    public class MImpressoraRelatorios
    {
        [DataMember(Name = "Id")]
        public int Id { get; set; }
        [DataMember(Name = "HostNameMaquina")]
        public string HostNameMaquina { get; set; }
        [DataMember(Name = "NomeImpressora")]
        public string NomeImpressora { get; set; }
        [DataMember(Name = "Ativo")]
        public bool Ativo { get; set; }
        [DataMember(Name = "Descricao")]
        public string Descricao { get; set; }
        /// <summary>
        /// Free text with no fixed set of values, so readers must not rely on a format.
        /// </summary>
        [DataMember(Name = "UltimoStatus")]
        public string UltimoStatus { get; set; }
    }
}
