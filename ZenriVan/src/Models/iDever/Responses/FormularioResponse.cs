/*
 * Form made of an id, a name and its ordered QuestaoResponse questions.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class FormularioResponse
    {
        [DataMember(Name = "idFormulario")]
        public int IdFormulario { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; set; }

        [DataMember(Name = "questoes")]
        public List<QuestaoResponse> Questoes { get; set; }
    }
}
