/*
 * Pre-registration reply holding a message and a success field.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    public class PreCadastroResponse
    {
        [DataMember(Name = "mensagem")]
        public string Mensagem { get; set; }

        /// <summary>
        /// Sucesso is a string, not a bool, so compare it as text.
        /// </summary>
        [DataMember(Name = "sucesso")]
        public string Sucesso { get; set; }
    }
}
