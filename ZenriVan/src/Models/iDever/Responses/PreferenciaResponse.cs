/*
 * Preference entry whose value is typed object, so callers must cast it.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    [DataContract]
    public class PreferenciaResponse
    {
        [DataMember(Name = "chave")]
        public string Chave { get; set; }

        [DataMember(Name = "valor")]
        public object Valor { get; set; }
    }
}
