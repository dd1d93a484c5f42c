using Newtonsoft.Json;
using System.Net;

namespace ZenriVan.Models
{
    /// <summary>
    /// Classe para armazenar a resposta de requisições feitas com a integração.
    /// </summary>
    public class GenericResponse
    {
        /// <summary>
        /// Construtor padrão da clsse
        /// </summary>
        public GenericResponse() { }

        /// <summary>
        /// construtor da classe que preenche todos os campos caso seja possível ter acesso a requisição que foi feita, e a resposta obtida
        /// </summary>
        /// <param name="url">Url da requisição</param>
        /// <param name="requestBody">Body da requisição enviada</param>
        /// <param name="response">Resposta original da integração</param>
        /// <param name="code">Código da resposta obtida</param>
        public GenericResponse(string url, string requestBody, string response, HttpStatusCode code)
        {
            // Every property carries JsonIgnore, so serializing this object with Newtonsoft.Json
            // yields an empty object. The values are only for the caller to read the request and
            // response back.
            this.Url = url;
            this.RequestBody = requestBody;
            this.JsonResponse = response;
            this.StatusCode = code;
        }

        /// <summary>
        /// construtor da classe que preenche apenas os campos de url e resposta, caso não seja possível ter acesso ao corpo da requisição
        /// </summary>
        /// <param name="url">Url da requisição</param>
        /// <param name="response">Resposta original da integração</param>
        /// <param name="code">Código da resposta obtida</param>
        public GenericResponse(string url, string response, HttpStatusCode code)
        {
            // RequestBody stays null with this constructor, so code reading it must handle
            // responses built without the request body.
            this.Url = url;
            this.JsonResponse = response;
            this.StatusCode = code;
        }

        /// <summary>
        /// Url da requisição
        /// </summary>
        [JsonIgnore]
        public string Url { get; set; }

        /// <summary>
        /// Corpo da requisição enviada
        /// </summary>
        [JsonIgnore]
        public string RequestBody { get; set; }

        /// <summary>
        /// Json da resposta original
        /// </summary>
        [JsonIgnore]
        public string JsonResponse { get; set; }

        /// <summary>
        /// Código da resposta obtida na requisição
        /// </summary>
        [JsonIgnore]
        public HttpStatusCode StatusCode { get; set; }
    }
}
