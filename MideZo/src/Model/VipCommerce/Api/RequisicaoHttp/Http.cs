/*
 * Sends requests to the remote API using a new HttpClient for each call. Every request carries the
 * same headers: a JSON Accept header, Basic authorization from Integracao.TokenVipCommerce, a
 * DomainKey header and a User-Agent named after the monitor service. Each response goes to LogHttp
 * before it is returned. Callers judge success from IsSuccessStatusCode, because HttpClient
 * returns non-success statuses without throwing. The calls block through AsyncHelper.RunSync.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Web.Http;
using MideZo.Core;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Model.VipCommerce.Api.RequisicaoHttp
{
    public class Http
    {
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";
        public static HttpResponseMessage Post(string url, string json)
        {
            var response = (HttpResponseMessage)null;
            var client = new HttpClient();
            try
            {
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Integracao.TokenVipCommerce());
                client.DefaultRequestHeaders.Add("DomainKey", Integracao.DomainKey());
                ProductInfoHeaderValue productInfoHeader = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                client.DefaultRequestHeaders.UserAgent.Add(productInfoHeader);
                // A request that runs longer than 300 seconds is cancelled by HttpClient and
                // surfaces as an exception rather than a response.
                client.Timeout = TimeSpan.FromSeconds(300);
                // The default completion option buffers the response body, so both LogHttp and the
                // caller can read the content.
                response = AsyncHelper.RunSync<HttpResponseMessage>(() => client.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")));

                // LogHttp rethrows its own failures, so the request may have reached the server
                // even though the caller sees an exception.
                LogHttp.EscreverLogRequisicao(json, response);

                return response;
            }
            catch
            {
                throw;
            }
        }
        public static HttpResponseMessage Put(string url, string json)
        {
            var response = (HttpResponseMessage)null;
            var client = new HttpClient();
            try
            {
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Integracao.TokenVipCommerce());
                client.DefaultRequestHeaders.Add("DomainKey", Integracao.DomainKey());
                ProductInfoHeaderValue productInfoHeader = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                client.DefaultRequestHeaders.UserAgent.Add(productInfoHeader);
                client.Timeout = TimeSpan.FromSeconds(300);
                // Uses the same headers and timeout as Post; only the verb differs.
                response = AsyncHelper.RunSync<HttpResponseMessage>(() => client.PutAsync(url, new StringContent(json, Encoding.UTF8, "application/json")));

                LogHttp.EscreverLogRequisicao(json, response);
                
                return response;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// A transport failure (HttpRequestException) leaves no response, so it is rethrown as it
        /// came. No log row is written in that case.
        /// </summary>
        public static HttpResponseMessage Get(string url)
        {
            var response = (HttpResponseMessage)null;
            var client = new HttpClient();
            try
            {
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Basic", Integracao.TokenVipCommerce());
                client.DefaultRequestHeaders.Add("DomainKey", Integracao.DomainKey());
                var productInfoHeader = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                client.DefaultRequestHeaders.UserAgent.Add(productInfoHeader);
                client.Timeout = TimeSpan.FromSeconds(300);
                // response is assigned only after the request has returned, so the
                // HttpRequestException filter below can match only exceptions raised after that
                // point.
                response = AsyncHelper.RunSync<HttpResponseMessage>(() => client.GetAsync(url));

                // Logs an empty request body, because a GET sends none.
                LogHttp.EscreverLogRequisicao("", response);
            }
            catch (HttpRequestException) when (response != null)
            { 
                // Wraps the received response in an HttpResponseException so the caller can still
                // inspect it.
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
