/*
 * Form question with id, text, order, type, required flag and a list held as a single string.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class QuestaoResponse
    {
        [DataMember(Name = "idQuestao")]
        public int IdQuestao { get; set; }

        /// <summary>
        /// The property is named QuestaoDesc, but it binds to the key "questao".
        /// </summary>
        [DataMember(Name = "questao")]
        public string QuestaoDesc { get; set; }

        [DataMember(Name = "ordem")]
        public int Ordem { get; set; }

        [DataMember(Name = "tipo")]
        public string Tipo { get; set; }

        [DataMember(Name = "exigido")]
        public bool Exigido { get; set; }

        /// <summary>
        /// Lista is one string, not a collection, so any splitting into options happens elsewhere.
        /// </summary>
        [DataMember(Name = "lista")]
        public string Lista { get; set; }
    }
}
