using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using static LinearMonitorCommons.TrataErro;
using LinearMonitorCommons.Model;

namespace MideZo.Core.Modules.Tarefas {
    public static class HttpRequest {

        /// <summary>
        /// Realiza uma consulta do tipo GET na API do LinearMonitor
        /// </summary>
        /// <param name="requestUri">Endereco da API</param>
        /// <returns>JSON em formato string com a resposta da API</returns>
        public static string Get(string requestUri) {
            // A fresh MonitorConfig is read on every call, so a changed token applies to the next
            // request. HTTP error statuses surface as WebException from GetResponse.
            try {

                // Recuperamos o token de autenticao
                MonitorConfig monitorConfig = new MonitorConfig();

                // Realizamos a consulta
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                request.Headers.Add("X-Auth-Token", monitorConfig.Token);
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();

                using (StreamReader streamReader = new StreamReader(response.GetResponseStream())) {
                    return streamReader.ReadToEnd();
                }
            }
            catch (Exception) {
                throw;
            }
        }

        public static List<Model.Tarefa> GetTarefasServidor(string requestUri) {
            try {

                // Recuperamos o token de autenticao
                MonitorConfig monitorConfig = new MonitorConfig();
                // Appends the query itself, so requestUri must not already carry one. Both values
                // are inserted unescaped.
                requestUri += $"?last_update={Model.Tarefa.RecuperaDataHoraUltimaAtualizacao()}&cnpj={DBHelper.RecuperaCnpj()}";

                // Realizamos a consulta
                List<Model.Tarefa> listaRetorno = new List<Model.Tarefa>();

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                request.Headers.Add("X-Auth-Token", monitorConfig.Token);
                HttpWebResponse response = (HttpWebResponse)request.GetResponse();

                using (StreamReader streamReader = new StreamReader(response.GetResponseStream())) {
                    string resultado = streamReader.ReadToEnd();
                    // An empty JSON array gives an empty list. A body of "null" gives null, which
                    // makes the caller's foreach throw.
                    listaRetorno = JsonConvert.DeserializeObject<List<Model.Tarefa>>(resultado);
                }
                return listaRetorno;
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// This is the only request sent without the token header. With an empty ServerKey, the
        /// local config is returned without any request.
        /// </summary>
        public static MonitorConfig ChecarRegistroServidor(int id_ = -1) {
            try {

                MonitorConfig monitorConfig = new MonitorConfig(id_);

                if (string.IsNullOrEmpty(monitorConfig.ServerKey))
                    return monitorConfig;

                // The URI template needs {0} for the CNPJ and {1} for the key. Both are escaped
                // here.
                var requestUri = String.Format(ApiURL.CheckServerRegisterUri(), Uri.EscapeDataString(DBHelper.RecuperaCnpj()), Uri.EscapeDataString(monitorConfig.ServerKey));

                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(requestUri);
                request.Method = "GET";
                request.Accept = "application/json";
                // ConfigureAwait(false) keeps the blocking wait from needing the caller's
                // synchronization context to resume.
                HttpWebResponse response = (HttpWebResponse)request.GetResponseAsync().ConfigureAwait(false).GetAwaiter().GetResult();

                using (StreamReader streamReader = new StreamReader(response.GetResponseStream())) {
                    string resultado = streamReader.ReadToEnd();
                    monitorConfig = BaseModel.DeserializeJSon<MonitorConfig>(resultado);
                    return monitorConfig;
                }
            }
            catch (Exception ex) {
                TrataErro.EscreverLog("Exception ChecarRegistroServidor");
                TrataErro.EscreverLog(ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Envia um POST na API do Linear Monitor para atualizar uma tarefa
        /// </summary>
        /// <param name="postUri">Endereco da API</param>
        /// <param name="jsonData">JSON com resposta a ser gravada na tarefa</param>
        /// <returns></returns>
        public static string Post(string postUri, string jsonData) {
            try {

                // Recuperamos o token de autenticao
                MonitorConfig monitorConfig = new MonitorConfig();

                List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>() {
                    new KeyValuePair<string, string>("X-Auth-Token", monitorConfig.Token)
                };

                var httpResponse = Request(postUri, jsonData, headers, "POST");

                // Enviamos a resposta pegando o HTTP Status.
                using (StreamReader streamReader = new StreamReader(httpResponse.GetResponseStream())) {
                    return streamReader.ReadToEnd();
                }
            }
            catch {
                throw;
            }
        }

        /// <summary>
        /// Same as Post, but non-blocking, and it reads the body asynchronously.
        /// </summary>
        public static async Task<string> PostAsync(string postUri, string jsonData) {
            try {

                // Recuperamos o token de autenticao
                MonitorConfig monitorConfig = new MonitorConfig();

                List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>() {
                    new KeyValuePair<string, string>("X-Auth-Token", monitorConfig.Token)
                };

                var httpResponse = await RequestAsync(postUri, jsonData, headers, "POST");

                // Enviamos a resposta pegando o HTTP Status.
                using (StreamReader streamReader = new StreamReader(httpResponse.GetResponseStream())) {
                    return await streamReader.ReadToEndAsync();
                }
            }
            catch {
                throw;
            }
        }

        [Obsolete("Método usado no módulo de armazenagem de XMLs que foi descontinuado.")]
        public static string Post(string postUri, string jsonData, List<KeyValuePair<string, string>> headers) {
            try {

                MonitorConfig monitorConfig = new MonitorConfig();

                var httpResponse = Request(postUri, jsonData, headers, "POST");

                // Enviamos a resposta pegando o HTTP Status.
                using (StreamReader streamReader = new StreamReader(httpResponse.GetResponseStream())) {
                    return streamReader.ReadToEnd();
                }
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// The body is written only when jsonData is non-empty, and it must be written before
        /// GetResponse. Calls waiting 2 s or more for the response are printed to the console, so a
        /// 2.5 s wait prints while a 1.9 s wait does not. The timing excludes the body upload. The
        /// caller owns the returned response.
        /// </summary>
        public static HttpWebResponse Request(string postUri, string jsonData, List<KeyValuePair<string, string>> headers, string method) {
            try {
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(postUri);
                httpWebRequest.ContentType = "application/json; charset=utf-8";
                httpWebRequest.Accept = "application/json ";
                httpWebRequest.Method = method;

                foreach (var header in headers)
                    httpWebRequest.Headers.Add(header.Key, header.Value);

                if (!string.IsNullOrEmpty(jsonData)) {
                    using (StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream())) {
                        streamWriter.Write(jsonData);
                        streamWriter.Flush();
                    }
                }

                DateTime inicioPostResposta = System.DateTime.Now;

                var response = (HttpWebResponse)httpWebRequest.GetResponse();

                DateTime terminoPostResposta = System.DateTime.Now;

                if ((terminoPostResposta - inicioPostResposta).TotalSeconds >= 2) {
                    System.Console.WriteLine(
                        "{0}\nInicio: {1}, Fim: {2} - Diferença: {3}",
                        postUri, inicioPostResposta, terminoPostResposta,
                        (terminoPostResposta - inicioPostResposta).TotalSeconds);
                }

                return response;
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Async twin of Request. It returns WebResponse, so callers cast it when they need the
        /// HTTP status.
        /// </summary>
        public static async Task<WebResponse> RequestAsync(string postUri, string jsonData, List<KeyValuePair<string, string>> headers, string method) {
            try {
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(postUri);
                httpWebRequest.ContentType = "application/json; charset=utf-8";
                httpWebRequest.Accept = "application/json ";
                httpWebRequest.Method = method;

                foreach (var header in headers)
                    httpWebRequest.Headers.Add(header.Key, header.Value);

                if (!string.IsNullOrEmpty(jsonData)) {
                    using (StreamWriter streamWriter = new StreamWriter(await httpWebRequest.GetRequestStreamAsync())) {
                        streamWriter.Write(jsonData);
                        streamWriter.Flush();
                    }
                }

                DateTime inicioPostResposta = System.DateTime.Now;

                WebResponse response = await httpWebRequest.GetResponseAsync();

                DateTime terminoPostResposta = System.DateTime.Now;

                if ((terminoPostResposta - inicioPostResposta).TotalSeconds >= 2) {
                    System.Console.WriteLine(
                        "{0}\nInicio: {1}, Fim: {2} - Diferença: {3}",
                        postUri, inicioPostResposta, terminoPostResposta,
                        (terminoPostResposta - inicioPostResposta).TotalSeconds);
                }

                return response;
            }
            catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Only null selects Basic authentication. An empty string still produces a "Bearer "
        /// header with no token.
        /// </summary>
        public static List<KeyValuePair<string, string>> LinearXmlHeaders(string token) {
            try {

                // Recuperamos o token de autenticao
                List<KeyValuePair<string, string>> headers = new List<KeyValuePair<string, string>>();

                // Verificamos se a abertura de WebServices ainda está no ar para monitorar as mensagens
                if (token == null) {
                    // Se não, enviamos a resposta para o Painel de Atendimento via PHP como legado
                    byte[] encodedDataAsBytes = System.Text.Encoding.UTF8.GetBytes("YOUR_CLIENT_ID:YOUR_CLIENT_SECRET");
                    headers.Add(new KeyValuePair<string, string>("Authorization", "Basic " + Convert.ToBase64String(encodedDataAsBytes)));
                }
                else {
                    // Se sim, enviamos a resposta com Oauth
                    headers.Add(new KeyValuePair<string, string>("Authorization", "Bearer " + token));
                }

                return headers;
            }
            catch (Exception) {
                throw;
            }
        }

    }
}
