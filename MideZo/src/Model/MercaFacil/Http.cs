using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using static EvneNex.Repositorio;

namespace MideZo.Model.MercaFacil
{
    public class Http
    {
        /// <summary>
        /// The codes are kept in one comma-separated string. A lookup must split it or match whole
        /// codes, because "50" also occurs inside "502".
        /// </summary>
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        /// <summary>
        /// Callers append paths such as "v1/operators" directly, so the stored URL must end with
        /// "/".
        /// </summary>
        public static string BaseUrl
        {
            get { return Integracao.RecuperaUrl(Integracao.IdIntegracao.MercaFacil); }
        }

        /// <summary>
        /// Executa requisição HTTP do tipo POST (POST)
        /// </summary>
        /// <param name="url">URL do serviço REST</param>
        /// <param name="json">Objeto de envio para criar os dados no serviço REST</param>
        /// <param name="filial">Filial cujo código de autorização é usado no serviço REST</param>
        public static HttpResponseMessage Post(String url, String json, Int32 filial)
        {
            // Headers are set on this call's own client, so each request carries the token of its
            // own branch.
            HttpClient httpClient = new HttpClient();

            try
            {
                httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Integracao.TokenMercaFacil(filial));
                // The User-Agent is the service name plus this assembly's version.
                var headerValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                httpClient.DefaultRequestHeaders.UserAgent.Add(headerValue);
                
                // Blocks until the response arrives. A non-success status is returned to the
                // caller, not thrown.
                return httpClient.PostAsync(url, new StringContent(json, System.Text.Encoding.UTF8, "application/json")).Result;
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Executa requisição HTTP do tipo GET (GET)
        /// </summary>
        /// <param name="url">URL do serviço REST</param>
        /// <param name="json">Objeto de envio para criar os dados no serviço REST</param>
        /// <param name="filial">Filial cujo código de autorização é usado no serviço REST</param>
        public static HttpResponseMessage Get(String url, String json, Int32 filial)
        {
            HttpClient httpClient = new HttpClient();

            try
            {
                httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Integracao.TokenMercaFacil(filial));
                var headerValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                httpClient.DefaultRequestHeaders.UserAgent.Add(headerValue);

                // The GET is sent with no body.
                return httpClient.GetAsync(url).Result;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
