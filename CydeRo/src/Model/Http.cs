/*
 * Sends a blocking HTTP GET with the headers the caller supplies, adds a User-Agent product token
 * built from Ini.NomeServicoMonitor, and returns the response body as a string. A 401 response
 * becomes an exception whose message carries the body. Any other non-success status throws from
 * EnsureSuccessStatusCode.
 */
using GalnoNor;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using static EvneNex.Repositorio;

namespace CydeRo.Model
{
    class Http
    {
        internal static string Get(string url, Dictionary<string, object> headers, bool autenticar = false)
        {
            HttpResponseMessage response = null;
            string content = "";

            HttpClient httpClient = new HttpClient();

            try
            {
                // Each key and value is turned into text with ToString, so a null value in headers
                // throws before any request is sent.
                foreach (KeyValuePair<string, object> dict in headers)
                {
                    httpClient.DefaultRequestHeaders.Add(dict.Key.ToString(), dict.Value.ToString());
                }

                var productValue = new ProductHeaderValue(Ini.NomeServicoMonitor);
                var commentValue = new ProductInfoHeaderValue(productValue);
                httpClient.DefaultRequestHeaders.UserAgent.Add(commentValue);

                response = httpClient.GetAsync(url).Result;
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    String token = "";
                    throw new Exception("Acesso não autorizado.\nToken: |" + token + "|" + "\nResponse: " + response.Content.ReadAsStringAsync().Result);
                }
                // The body is read before EnsureSuccessStatusCode, so for other error codes the
                // text read here is lost when the exception propagates.
                content = response.Content.ReadAsStringAsync().Result;
                response.EnsureSuccessStatusCode();
            }
            catch
            {
                throw;
            }

            return content;
        }
    }
}
