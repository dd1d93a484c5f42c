/*
 * Campaign entry with id, name, description, a participation flag, a question with its right and
 * other answers, and a message.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class CampanhaResponse
    {
        [DataMember(Name = "id")]
        public int Id { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; set; }

        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }

        [DataMember(Name = "participando")]
        public bool Participando { get; set; }

        [DataMember(Name = "pergunta")]
        public string Pergunta { get; set; }

        /// <summary>
        /// The expected answer arrives as plain text inside the response, next to the alternative
        /// in RespostaOutra.
        /// </summary>
        [DataMember(Name = "respostaCerta")]
        public string RespostaCerta { get; set; }

        [DataMember(Name = "respostaOutra")]
        public string RespostaOutra { get; set; }

        [DataMember(Name = "mensagem")]
        public string Mensagem { get; set; }

    }
}
