/*
 * One row tying an Es1_Cod and a Filial to a Texto, a log timestamp, an Impresso flag, int
 * Impressora and Etiqueta codes, and Es1_Desc. Its DataMember names copy the property names
 * exactly, so the serialized field names are the same as the C# names.
 */
using System;
using System.Runtime.Serialization;

namespace MideZo.Models.Geral
{
    public class MFilaEtiquetas
    {
        [DataMember(Name = "Id")]
        public long Id { get; set; }
        [DataMember(Name = "Es1_Cod")]
        public long Es1_Cod { get; set; }
        [DataMember(Name = "Filial")]
        public int Filial { get; set; }
        [DataMember(Name = "Texto")]
        public string Texto { get; set; }
        [DataMember(Name = "DataHoraLog")]
        public DateTime DataHoraLog { get; set; }
        /// <summary>
        /// False on a new instance until it is explicitly set.
        /// </summary>
        [DataMember(Name = "Impresso")]
        public bool Impresso { get; set; }
        /// <summary>
        /// An int here, whereas MImpressaoRelatorio keeps its Impressora as a string.
        /// </summary>
        [DataMember(Name = "Impressora")]
        public int Impressora { get; set; }
        [DataMember(Name = "Etiqueta")]
        public int Etiqueta { get; set; }
        [DataMember(Name = "Es1_Desc")]
        public string Es1_Desc { get; set; }
    }
}
