using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web.Http;
using static EvneNex.Repositorio;

namespace MideZo.Model.SiteMercado
{
    /// <summary>
    /// Holds no code. It exists only so the namespace can carry documentation.
    /// </summary>
    class NamespaceDoc { } // This class is used for documentation purpose only.

    /// <summary>
    /// Classe responsável por realizar as requisições HTTP que não são 
    /// contempladas pelo client gerado a partir do .json da documentação, 
    /// não contempla a classe Autenticacao pois a mesma possui uma classe
    /// de request exclusiva.
    /// </summary>
    public class Http
    {
        /// <summary>
        /// Status codes held as one comma-separated string. A membership test must compare whole
        /// codes, since "50" is a substring of "502".
        /// </summary>
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        ///<summary>
        ///Retorna baseUrl do Site Mercado
        ///</summary>
        public static string BaseUrl
        {
            get
            {
                // Resolved on every access, so a change to the stored URL is picked up without a
                // restart.
                return Integracao.RecuperaUrl(Integracao.IdIntegracao.SM);
            }
        }

        ///<summary>
        ///Realiza o método HTTP Post e 
        ///retorna o objeto HttpResponseMessage.
        ///</summary>
        public static HttpResponseMessage Post(string url, string json, bool autenticar)
        {
            // A new client per call, so the headers set below affect only this request.
            var httpClient = new HttpClient();
            try
            {
                httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                if (autenticar)
                {
                    // The token must be retrieved before Chave is read for the header.
                    Autenticacao.Token.Recuperar();
                    httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);    
                }
                
                ProductInfoHeaderValue productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(productValue);

                // Blocks until the response arrives. Non-success statuses come back as a response,
                // and only transport failures throw.
                return httpClient.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;
            }
            catch
            {
                throw;
            }
        }

        ///<summary>
        ///Realiza o método HTTP Post com parametro autenticar igual a false e 
        ///retorna o objeto HttpResponseMessage.
        ///</summary>
        public static HttpResponseMessage Post(string url, string json)
        {
            try { return Http.Post(url, json, false); }
            catch (Exception) { throw; }
        }

        ///<summary>
        ///Realiza o método HTTP Get e 
        ///retorna o objeto HttpResponseMessage.
        ///</summary>
        public static HttpResponseMessage Get(string url)
        {
            HttpResponseMessage response = null;
            var httpClient = new HttpClient();
            try
            {
                // GET always authenticates, unlike Post, which does so only when asked.
                Autenticacao.Token.Recuperar();
                httpClient.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);


                ProductInfoHeaderValue productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(productValue);

                response = httpClient.GetAsync(url).Result;
            }
            catch (HttpRequestException) //non success
            {
                throw new HttpResponseException(response);
            }
            catch
            {
                throw;
            }
            return response;
        }
    }
}
