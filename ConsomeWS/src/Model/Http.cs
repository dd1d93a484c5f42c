/*
 * Sends a blocking HTTP GET with a new client per call, adding caller headers and a User-Agent
 * from the configured monitor service name, and returns the body as text. A 401 throws with the
 * body; other failures throw without it.
 */
using System;
using System.Collections.Generic;

namespace ConsomeWS.Model
{
    internal class Http
    {
        internal static string Get(string url, Dictionary<string, object> headers, bool autenticar = false)
        {
            System.Net.Http.HttpResponseMessage httpResponse = null;

            System.Net.Http.HttpClient hc = new System.Net.Http.HttpClient();
            string result = ""; ;

            try
            {
                // Headers
                foreach (var r in headers)
                {
                    // A null value throws here, before any request is sent.
                    hc.DefaultRequestHeaders.Add(r.Key.ToString(), r.Value.ToString());
                }

                System.Net.Http.Headers.ProductHeaderValue prod = new System.Net.Http.Headers.ProductHeaderValue(EvneNex.Repositorio.Ini.NomeServicoMonitor);
                System.Net.Http.Headers.ProductInfoHeaderValue pinfo = new System.Net.Http.Headers.ProductInfoHeaderValue(prod);

                hc.DefaultRequestHeaders.UserAgent.Add(pinfo);

                // .Result blocks the caller; failures surface wrapped in an AggregateException.
                httpResponse = hc.GetAsync(url).Result;
                if (httpResponse.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                {
                    string token = "";
                    throw new Exception("Acesso não autorizado.\nToken: |" + token + "|\nResponse: " + httpResponse.Content.ReadAsStringAsync().Result);
                }
                result = httpResponse.Content.ReadAsStringAsync().Result;
                // Checked after reading, so the text read above is lost when this throws.
                httpResponse.EnsureSuccessStatusCode();
            }
            catch
            {
                throw;
            }
            return result;
        }
    }
}
