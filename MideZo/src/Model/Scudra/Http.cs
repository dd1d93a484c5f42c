/*
 * Thin blocking wrapper over HttpClient for calls to the remote API. Each request creates its own
 * HttpClient and sets the User-Agent from Ini.NomeServicoMonitor. Where authentication applies, it
 * refreshes the token through Autenticacao.Token.Recuperar and then sends Token.Chave as a Bearer
 * header. Async calls are waited on with .Result, so each method returns only once the response
 * has arrived. POST, PUT and DELETE hand the raw response back to the caller, while GET returns
 * the body text and turns a non-success status into an exception.
 */
namespace MideZo.Model.Scudra
{
    using System;
    using System.Collections.Generic;
    using System.Net.Http;
    using System.Net.Http.Headers;
    using System.Text;
    using System.Web.Http;
    using static EvneNex.Repositorio;

    public class Http
    {
        /// <summary>
        /// Comma-separated list spliced into an SQL IN clause by EntidadeIntegracao.TodasPendentes.
        /// Failed queue rows with these statuses are picked up again.
        /// </summary>
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        /// <summary>
        /// Read afresh on every access, and callers append the route straight after it with no
        /// separator.
        /// </summary>
        public static string BaseUrl
        {
            get
            {
                return Integracao.RecuperaUrl(Integracao.IdIntegracao.SCUDRA);
            }
        }

        public static HttpResponseMessage Post(string url, string json, bool autenticar)
        {
            HttpClient httpClient = new HttpClient();

            try
            {
                httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                if (autenticar)
                {
                    // Recuperar runs before Chave is read, so the header carries the token it
                    // prepares.
                    Autenticacao.Token.Recuperar();

                    httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);
                }

                ProductInfoHeaderValue userAgent = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(userAgent);
                // The response is returned whatever its status, and callers check
                // IsSuccessStatusCode themselves.
                return httpClient.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Always authenticated, unlike Post, which takes a flag.
        /// </summary>
        public static HttpResponseMessage Put(string url, string json)
        {
            HttpClient httpClient = new HttpClient();

            try
            {
                httpClient.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                Autenticacao.Token.Recuperar();
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);

                ProductInfoHeaderValue userAgent = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(userAgent);

                // Allows up to 300 seconds instead of HttpClient's default of 100.
                // VendaScudra.Integrar sends a whole day's sales through this overload.
                httpClient.Timeout = TimeSpan.FromSeconds(300);

                return httpClient.PutAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Unauthenticated POST.
        /// </summary>
        public static HttpResponseMessage Post(string url, string json)
        {
            try
            {
                return Post(url, json, false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Authenticated PUT with no body and the default timeout; this overload sets no Accept
        /// header.
        /// </summary>
        public static HttpResponseMessage Put(string url)
        {
            HttpClient httpClient = new HttpClient();

            try
            {
                Autenticacao.Token.Recuperar();
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);

                ProductInfoHeaderValue userAgent = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(userAgent);
                return httpClient.PutAsync(url, null).Result;
            }
            catch (HttpRequestException)
            {
                throw;
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Custom headers are added first, followed by the optional Bearer header and the
        /// User-Agent.
        /// </summary>
        public static string Get(string url, Dictionary<string, object> headers, bool autenticar)
        {
            HttpResponseMessage result = null;
            string content = "";

            HttpClient httpClient = new HttpClient();

            try
            {
                foreach (KeyValuePair<string, object> item in headers)
                {
                    // Each header value is sent as its ToString text.
                    httpClient.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                }

                if (autenticar)
                {
                    Autenticacao.Token.Recuperar();

                    httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);
                }

                ProductInfoHeaderValue userAgent = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(userAgent);

                result = httpClient.GetAsync(url).Result;
                // The body is read before the status check so that it can be returned.
                // EnsureSuccessStatusCode then throws HttpRequestException for any status outside
                // 200-299.
                content = result.Content.ReadAsStringAsync().Result;
                result.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException)
            {
                // Rethrows as HttpResponseException carrying the whole response, so callers can
                // inspect its status and content.
                throw new HttpResponseException(result);
            }
            catch (Exception)
            {
                throw;
            }

            return content;
        }

        /// <summary>
        /// GET with the given headers and no authentication.
        /// </summary>
        public static string Get(string url, Dictionary<string, object> headers)
        {
            try
            {
                return Get(url, headers, false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Authenticated GET with no extra headers.
        /// </summary>
        public static string Get(string url)
        {
            try
            {
                Dictionary<string, object> headers = new Dictionary<string, object>();
                return Get(url, headers, true);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Authenticated DELETE; the response is returned whatever its status.
        /// </summary>
        public static HttpResponseMessage Delete(string url)
        {
            HttpClient httpClient = new HttpClient();

            try
            {
                Autenticacao.Token.Recuperar();
                httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);

                ProductInfoHeaderValue userAgent = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                httpClient.DefaultRequestHeaders.UserAgent.Add(userAgent);
                return httpClient.DeleteAsync(url).Result;
            }
            catch (HttpRequestException)
            {
                throw;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
