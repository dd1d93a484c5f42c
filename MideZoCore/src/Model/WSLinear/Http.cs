/*
 * Sends blocking GET and POST requests, each on a new HttpClient carrying a user agent from
 * Ini.NomeServicoMonitor and, when autenticar is set, a bearer token taken from Autenticacao.Token
 * after Recuperar. A 401 reply in either method clears the stored key and throws. Get returns the
 * body text, and Post returns the response itself.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;

namespace MideZo.Core.Model.WSLinear
{
    public class Http
    {
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        /// <summary>
        /// headers must not be null, and each value goes through ToString, so a null value fails
        /// before any request is sent.
        /// </summary>
        public static string Get(string url, System.Collections.Generic.Dictionary<string, object> headers, bool autenticar)
        {
            HttpResponseMessage response = null;
            string retorno = "";

            HttpClient client = new HttpClient();

            try
            {
                foreach (var item in headers)
                {
                    client.DefaultRequestHeaders.Add(item.Key.ToString(), item.Value.ToString());
                }

                if (autenticar)
                {
                    Autenticacao.Token.Recuperar();
                    client.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);
                }

                var productValue = new ProductHeaderValue(EvneNex.Repositorio.Ini.NomeServicoMonitor);
                var productInfoValue = new ProductInfoHeaderValue(productValue);

                client.DefaultRequestHeaders.UserAgent.Add(productInfoValue);

                // .Result blocks until the reply arrives, so a transport failure surfaces wrapped
                // in an AggregateException.
                response = client.GetAsync(url).Result;

                // Unauthorized is checked before the general status check so that the key is
                // cleared first.
                if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                {
                    Autenticacao.Token.Chave = "";
                    throw new System.Exception($"Acesso não autorizado.\nToken: |{Autenticacao.Token.Chave}|\nResponse: {response.Content.ReadAsStringAsync().Result}");
                }

                // The body is read before EnsureSuccessStatusCode, which throws for any other
                // non-2xx status, so a 404, for example, ends in an exception instead of a
                // returned body.
                retorno = response.Content.ReadAsStringAsync().Result;
                response.EnsureSuccessStatusCode();
            }
            catch
            {
                throw;
            }

            return retorno;
        }

        /// <summary>
        /// Unlike Get, only a 401 throws here, so a 500 comes back as the returned response and
        /// callers must check its status.
        /// </summary>
        public static HttpResponseMessage Post(string url, string json, bool autenticar)
        {
            HttpResponseMessage response = null;

            HttpClient client = new HttpClient();

            try
            {
                client.DefaultRequestHeaders.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));

                if (autenticar)
                {
                    Autenticacao.Token.Recuperar();
                    client.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", Autenticacao.Token.Chave);
                }

                var productValue = new ProductHeaderValue(EvneNex.Repositorio.Ini.NomeServicoMonitor);
                var productInfoValue = new ProductInfoHeaderValue(productValue);

                client.DefaultRequestHeaders.UserAgent.Add(productInfoValue);

                response = client.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;

                if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                {
                    Autenticacao.Token.Chave = "";
                    throw new System.Exception($"Acesso não autorizado.\nToken: |{Autenticacao.Token.Chave}|\nResponse: {response.Content.ReadAsStringAsync().Result}");
                }

                return response;
            }
            catch
            {
                throw;
            }
        }
    }
}
