using Newtonsoft.Json.Linq;

namespace CydeRo
{
    /// <summary>
    /// Formata o payload JSON das integrações para exibição.
    /// </summary>
    public static class JsonHelper
    {
        /// <summary>Devolve o JSON indentado; texto que não é JSON volta como veio.</summary>
        public static string FormatJson(string json)
        {
            try
            {
                return JToken.Parse(json).ToString(Newtonsoft.Json.Formatting.Indented);
            }
            catch (Newtonsoft.Json.JsonReaderException)
            {
                return json;
            }
        }
    }
}
