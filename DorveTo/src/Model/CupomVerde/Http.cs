/*
 * Sends JSON POST and GET requests through a new HttpClient created on each call, blocking on
 * every asynchronous result. The shorter overloads forward to the full ones. The two-argument Get
 * passes empty headers and turns on the x-api-key header taken from the integration's TOKEN, while
 * the three-argument Post and Get leave it off. Post hands back the raw response whatever its
 * status, whereas the full Get returns the body text and turns a failure status into an
 * HttpResponseException that carries the response.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DorveTo.Model.CupomVerde.TagLinear;
using DorveTo.RenneTra;
using static EvneNex.Repositorio;

namespace DorveTo.Model.CupomVerde
{
    public class Http
    {

        public const string CODIGOS_FALHA_CONEXAO = "400,401,404,409,422,500";
        public static Integracao _integracao;
        public static string BaseUrl = "";

        public static HttpResponseMessage Post(string url, string json, Integracao integracao, bool autenticar)
        {
            HttpClient HttpClient = new HttpClient();
            try
            {


                HttpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                if (autenticar)
                {
                    // The header is added only when autenticar is true, and integracao is read
                    // only here, so the unauthenticated path never touches it.
                    HttpClient.DefaultRequestHeaders.Add("x-api-key", integracao.TOKEN);
                }
                
                // The User-Agent names the product WSLinear, while Get uses Ini.NomeServicoMonitor
                // instead.
                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("WSLinear"));
                HttpClient.DefaultRequestHeaders.UserAgent.Add(productValue);


                // Result blocks the calling thread until the request completes, and failures
                // surface wrapped in AggregateException.
                HttpResponseMessage response = HttpClient.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;
                string conteudo = response.Content.ReadAsStringAsync().Result;
                // The status is not checked here, so callers must inspect StatusCode themselves.
                return response;
            }

            catch (Exception)
            {
                throw;
            }
        }
        public static HttpResponseMessage Post(string url, string json, Integracao integracao)
        {
            try
            {
                return Post(url, json, integracao, false);

            }

            catch (Exception)
            {
                throw;
            }
        }
        public static string Get(string url, Dictionary<string, object> headers, Integracao integracao, bool autenticar)
        {
            HttpResponseMessage response = null;
            string conteudo = "";

            HttpClient HttpClient = new HttpClient();
            try
            {
                // Each entry becomes a default header from its ToString text, so a null key or
                // value throws.
                foreach (var x in headers)
                {
                    HttpClient.DefaultRequestHeaders.Add(x.Key.ToString(), x.Value.ToString());
                }

                if (autenticar)
                {
                    HttpClient.DefaultRequestHeaders.Add("x-api-key", integracao.TOKEN);

                }

                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                HttpClient.DefaultRequestHeaders.UserAgent.Add(productValue);


                response = HttpClient.GetAsync(url).Result;

                // The body is read before the status check, but it is returned only when the
                // status succeeds.
                conteudo = response.Content.ReadAsStringAsync().Result;

                // A non-success status throws HttpRequestException, which is rethrown below as
                // HttpResponseException carrying this response.
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException)
            {
                throw new HttpResponseException(response);

            }
            
            catch (Exception )
            {
                throw;
            }
            return conteudo;
        }

        public static string Get(string url, Dictionary<string, object> headers, Integracao integracao)
        {
            try
            {

               // Passes autenticar as false, so no x-api-key header is sent.
               return Get(url, headers, integracao, false);
            }

            catch (Exception )
            {
                throw;
            }
            
        }
        public static string Get(string url, Integracao integracao)
        {
            try
            {
                // The empty dictionary adds no custom headers, and autenticar true makes
                // integracao's TOKEN required.
                Dictionary<string, object> headers = new Dictionary<string, object>();

                return Get(url, headers, integracao, true);
            }

            catch (Exception )
            {
                throw;
            }
        }
    }
}
