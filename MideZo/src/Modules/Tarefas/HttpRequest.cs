/*
 * Static HTTP helpers for JSON calls. Get, GetTarefasServidor and the two-argument Post and
 * PostAsync read the token from a new MonitorConfig(-1) and send it as X-Auth-Token;
 * ChecarRegistroServidor sends no token. All Post variants go through Request or RequestAsync,
 * which set JSON headers, write the body and log slow responses to the console. ScanntechHeaders
 * and LinearXmlHeaders build header lists in the form those two methods take.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using Newtonsoft.Json;
using MideZo.Core.Model;
using MideZo.Model.Scanntech;
using System.Text;
using System.Threading.Tasks;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using System.Net.Http;
using System.Net.Http.Headers;

namespace MideZo.Modules.Tarefas
{
    public static class HttpRequest
    {
        public static string Get(string requestUri)
        {
            try
            {
                MonitorConfig shouldExecute = new MonitorConfig(-1);
                // The asynchronous call is blocked on; ConfigureAwait(false) keeps its
                // continuation off any captured synchronization context. An error status surfaces
                // as a WebException from this call.
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                request.Headers.Add("X-Auth-Token", shouldExecute.Token);
                using (var reader = new StreamReader(request.GetResponseAsync().ConfigureAwait(false).GetAwaiter().GetResult().GetResponseStream()))
                    return reader.ReadToEnd();
            }
            catch (Exception)
            {
                throw;
            }
        }


        public static List<Tarefa> GetTarefasServidor(string requestUri)
        {
            try
            {
                MonitorConfig shouldExecute = new MonitorConfig(-1);
                // The query is appended with '?', so requestUri must not already carry a query
                // string. last_update comes from Tarefa.RecuperaDataHoraUltimaAtualizacao and cnpj
                // from DBHelper.
                requestUri += string.Format("?last_update={0}&cnpj={1}", Tarefa.RecuperaDataHoraUltimaAtualizacao(), DBHelper.RecuperaCnpj());
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                request.Headers.Add("X-Auth-Token", shouldExecute.Token);
                // A JSON body of null deserializes to null rather than an empty list.
                using (var reader = new StreamReader(request.GetResponseAsync().ConfigureAwait(false).GetAwaiter().GetResult().GetResponseStream()))
                    return JsonConvert.DeserializeObject<List<Tarefa>>(reader.ReadToEnd());
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static MonitorConfig ChecarRegistroServidor()
        {
            try
            {
                MonitorConfig shouldExecute = new MonitorConfig(-1);
                // Without a ServerKey, the locally loaded config is returned and no request is
                // made.
                if (string.IsNullOrEmpty(shouldExecute.ServerKey))
                {
                    return shouldExecute;
                }
                // CNPJ and ServerKey are escaped and passed as format arguments 0 and 1 to the URI
                // template. Unlike the other GETs, no X-Auth-Token is sent.
                string requestUri = string.Format(
                    MideZo.Core.ApiURL.CheckServerRegisterUri(),
                    Uri.EscapeDataString(DBHelper.RecuperaCnpj()),
                    Uri.EscapeDataString((shouldExecute.ServerKey)));
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                using (var reader = new StreamReader(request.GetResponseAsync().ConfigureAwait(false).GetAwaiter().GetResult().GetResponseStream()))
                    return BaseModel.DeserializeJSon<MonitorConfig>(reader.ReadToEnd());
            }
            catch (Exception e)
            {
                // A marker line and the message are logged before rethrowing, so callers still see
                // the original exception.
                TrataErro.EscreverLog("Exception ChecarRegistroServidor");
                TrataErro.EscreverLog(e.Message);
                throw;
            }
        }

        public static string Post(string postUri, string jsonData)
        {
            try
            {
                var shouldExecute = new MonitorConfig(-1);
                var headers = new List<KeyValuePair<string, string>>{
                      new KeyValuePair<string, string>("X-Auth-Token", shouldExecute.Token)
                };

                // Request returns the response undisposed; disposing the reader below closes its
                // stream.
                var response = Request(postUri, jsonData, headers, "POST");

                using (var reader = new StreamReader(response.GetResponseStream()))
                    return reader.ReadToEnd();
            }
            catch
            {
                throw;
            }
        }

        public static async Task<string> PostAsync(string postUri, string jsonData)
        {
            try
            {
                var shouldExecute = new MonitorConfig(-1);
                var headers = new List<KeyValuePair<string, string>>{
                      new KeyValuePair<string, string>("X-Auth-Token", shouldExecute.Token)
                };

                // Same flow as Post, but RequestAsync and the body read are awaited instead of
                // blocked on.
                var response = await RequestAsync(postUri, jsonData, headers, "POST");

                using (var streamReader = new StreamReader(response.GetResponseStream()))
                {
                    return await streamReader.ReadToEndAsync();
                }
            }
            catch
            {
                throw;
            }
        }

        [Obsolete("Método usado no módulo de armazenagem de XMLs que foi descontinuado.")]
        public static string Post(string postUri, string jsonData, List<KeyValuePair<string, string>> headers)
        {
            try
            {
                // Caller-supplied headers are sent as given; no token is added.
                var response = Request(postUri, jsonData, headers, "POST");

                using (var reader = new StreamReader(response.GetResponseStream()))
                    return reader.ReadToEnd();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sends the request with a JSON content type and the caller's headers, then returns the
        /// raw HttpWebResponse. The caller owns it and must close it or its stream.
        /// </summary>
        public static HttpWebResponse Request(string postUri, string jsonData, List<KeyValuePair<string, string>> headers, string method)
        {
            try
            {

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(postUri);
                request.ContentType = "application/json; charset=utf-8";
                request.Accept = "application/json ";
                request.Method = method;

                foreach (var header in headers)
                {
                    // HttpWebRequest rejects restricted headers such as Content-Type or Accept
                    // through Headers.Add, so those must be set through properties, as above.
                    request.Headers.Add(header.Key, header.Value);
                }

                // With null or empty jsonData no request stream is opened, so no body is sent.
                if (!String.IsNullOrEmpty(jsonData))
                {
                    // StreamWriter writes UTF-8 without a byte-order mark, matching the declared
                    // charset. Disposing it closes the request stream, which must happen before
                    // the response is requested.
                    using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                    {
                        streamWriter.Write(jsonData);
                        streamWriter.Flush();
                    }
                }

                var now = DateTime.Now;
                var response = (HttpWebResponse)request.GetResponseAsync().ConfigureAwait(false).GetAwaiter().GetResult();
                var now2 = DateTime.Now;
                var temp = now2 - now;
                // Only the wait for the response is timed, and only waits of 2 seconds or more are
                // logged. A 2.5 s wait prints the URI, start, end and difference; a 1.9 s wait
                // prints nothing.
                if (temp.TotalSeconds >= 2)
                {
                    Console.WriteLine("{0}\\nInicio: {1}, Fim: {2} - Diferença: {3}", postUri, now, now2, temp.TotalSeconds);
                }

                return response;
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Asynchronous twin of Request. It returns the base WebResponse and awaits without
        /// ConfigureAwait, so continuations resume on the caller's context if there is one.
        /// </summary>
        public static async Task<WebResponse> RequestAsync(string postUri, string jsonData, List<KeyValuePair<string, string>> headers, string method)
        {
            try
            {

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(postUri);
                request.ContentType = "application/json; charset=utf-8";
                request.Accept = "application/json ";
                request.Method = method;

                foreach (var header in headers)
                {
                    request.Headers.Add(header.Key, header.Value);
                }

                if (!String.IsNullOrEmpty(jsonData))
                {
                    using (var streamWriter = new StreamWriter(await request.GetRequestStreamAsync()))
                    {
                        streamWriter.Write(jsonData);
                        streamWriter.Flush();
                    }
                }

                var now = DateTime.Now;
                var response = await request.GetResponseAsync();
                var now2 = DateTime.Now;
                var temp = now2 - now;
                if (temp.TotalSeconds >= 2)
                {
                    Console.WriteLine("{0}\\nInicio: {1}, Fim: {2} - Diferença: {3}", postUri, now, now2, temp.TotalSeconds);
                }

                return response;
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Builds headers from a ScanntechConfig: the PDV version (empty when null), this
        /// assembly's version, and Basic auth from user and password. For example, user "a" and
        /// password "b" give "a:b", sent as "Basic YTpi". A null user or password joins as empty
        /// text.
        /// </summary>
        public static List<KeyValuePair<string, string>> ScanntechHeaders(ScanntechConfig config)
        {
            try
            {
                var headers = new List<KeyValuePair<string, string>>()
                {
                      new KeyValuePair<string, string>("pdv-version", config.VersaoPDV ?? String.Empty)
                };

                string versao = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

                headers.Add(new KeyValuePair<string, string>("backEnd-version", versao ?? String.Empty));

                var unBase64 = config.Usuario + ":" + config.Senha;
                var base64 = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(unBase64));
                headers.Add(new KeyValuePair<string, string>("Authorization", "Basic " + base64));

                return headers;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// A null token selects Basic auth over the fixed client string. Any other value, even an
        /// empty string, is sent as a Bearer token.
        /// </summary>
        public static List<KeyValuePair<string, string>> LinearXmlHeaders(string token)
        {
            try
            {
                var headers = new List<KeyValuePair<string, string>>();

                if (token == null)
                {
                    var bytes = Encoding.UTF8.GetBytes("<client-id>:<client-secret>");

                    headers.Add(new KeyValuePair<string, string>("Authorization", "Basic " + Convert.ToBase64String(bytes)));
                }
                else
                {
                    headers.Add(new KeyValuePair<string, string>("Authorization", "Bearer " + token));
                }

                return headers;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
