/*
 * Sends outgoing HTTP requests and returns the response, building a new HttpClient or RestClient
 * for each call and blocking on it with .Result. When a call is authenticated, it first calls
 * Recuperar on the injected IToken and then sends its Chave as a Bearer header. Post, Put, the GET
 * overloads, the header-dictionary Delete and Patch use HttpClient. Post_RestSharp,
 * Patch_RestSharp and the JSON-body Delete all go through EnviarRequisicao. The GET overloads
 * chain down to the four-argument Get, and only Get and Patch turn a failed status into an
 * HttpResponseException.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Web.Http;
using RestSharp;
using CalmeNo.Interfaces;
using CalmeNo.Logging.Shipay;

namespace CalmeNo.Model
{
    class Http
    {
        /// <summary>
        /// Only state shared by the methods; each authenticated request calls Recuperar before it
        /// reads Chave.
        /// </summary>
        readonly IToken _token;
        /// <summary>
        /// Several status codes held in one comma-separated string, so testing a single code means
        /// splitting on the commas.
        /// </summary>
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        public Http(IToken token)
        {
            _token = token;
        }

        /// <summary>
        /// EncodeForm true sends data as a form-urlencoded body and ignores jsondata. Otherwise
        /// jsondata, when not empty, is the JSON body and each data pair becomes a request header.
        /// An empty jsondata posts with no body. The status code is returned unchecked.
        /// </summary>
        public HttpResponseMessage Post(string url, IEnumerable<KeyValuePair<string, string>> data, bool autenticar = false, string jsondata = "", bool EncodeForm = false)
        {
            // Sets the process-wide protocol to TLS 1.2, which affects every later connection in
            // the process, not only this one.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
            HttpResponseMessage httpResponse = null;
            var http = new HttpClient();

            try
            {
                http.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("*/*"));

                if (autenticar)
                {
                    _token.Recuperar();
                    http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);
                }
                // Only this method puts the assembly version in the User-Agent; the others send
                // just the product name.
                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo", Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);

                if (EncodeForm)
                {
                    var formContent = new FormUrlEncodedContent(data);

                    // .Result blocks the calling thread until the response arrives.
                    httpResponse = http.PostAsync(url, formContent).Result;
                }
                else
                {
                    HttpContent JsonContent = null;

                    if (!string.IsNullOrEmpty(jsondata))
                    {

                        JsonContent = new StringContent(jsondata, System.Text.Encoding.UTF8);
                        // The type is set on the content headers, which is what the server sees as
                        // the body type.
                        JsonContent.Headers.ContentType = new MediaTypeHeaderValue("application/json");

                        // inclusão do Content Type na lista dos headers.
                        http.DefaultRequestHeaders.Add("ContentType", "application/json");
                    }
                    if (data != null)
                    {
                        foreach (var item in data)
                        {
                            // In this branch the pairs become headers, not body fields; a null key
                            // or value throws on ToString.
                            http.DefaultRequestHeaders.Add(item.Key.ToString(), item.Value.ToString());
                        }
                    }
                    httpResponse = http.PostAsync(url, JsonContent).Result;
                    // The read task is started but not awaited; callers read Content themselves.
                    httpResponse.Content.ReadAsStringAsync();
                    // https://stackoverflow.com/questions/20022301/httpclient-getasync-postasync-sendasync-never-return
                }
                return httpResponse;


            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Posts json through EnviarRequisicao, with data's pairs as headers. The body is copied
        /// into str_response and also wrapped in a new message carrying the same status code;
        /// non-success codes are not thrown.
        /// </summary>
        public HttpResponseMessage Post_RestSharp(string url, dynamic data, string json, bool autenticar, ref string str_response)
        {
            try
            {
                IRestResponse response = EnviarRequisicao(url, data, json, autenticar, ref str_response, Method.POST);
                return new HttpResponseMessage(response.StatusCode)
                {
                    Content = new StringContent(response.Content, System.Text.Encoding.UTF8, "application/json")
                };
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same as Post_RestSharp but with the PATCH verb.
        /// </summary>
        public HttpResponseMessage Patch_RestSharp(string url, dynamic data, string json, bool autenticar, ref string str_response)
        {
            try
            {
                IRestResponse response = EnviarRequisicao(url, data, json, autenticar, ref str_response, Method.PATCH);
                return new HttpResponseMessage(response.StatusCode)
                {
                    Content = new StringContent(response.Content, System.Text.Encoding.UTF8, "application/json")
                };
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The client is built on the whole url and the request has no resource path, so url must
        /// be the full address. Because data is dynamic, any enumerable of items with Key and Value
        /// works, such as the Dictionary&lt;string,string&gt; passed by Delete.
        /// </summary>
        IRestResponse EnviarRequisicao(string url, dynamic data, string json, bool autenticar, ref string str_response, Method method)
        {
            var client = new RestClient(url);
            var request = new RestRequest(method);
            // RestSharp counts this timeout in milliseconds, so 12000 gives 12 seconds.
            client.Timeout = 12000;

            try
            {
                if (data != null)
                {
                    foreach (var item in data)
                    {
                        request.AddHeader(item.Key.ToString(), item.Value.ToString());
                    }
                }
                // Authorization is added after the caller's headers.
                if (autenticar)
                {
                    _token.Recuperar();
                    var bearer = "Bearer " + _token.Chave;
                    request.AddHeader("Authorization", bearer);
                }

                // With ParameterType.RequestBody, RestSharp uses the parameter name as the content
                // type. The body is attached even when json is empty.
                request.AddParameter("application/json", json, ParameterType.RequestBody);
                IRestResponse response = client.Execute(request);

                str_response = response.Content;

                return response;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Always authenticated and has no status check. The 300-second timeout replaces
        /// HttpClient's 100-second default.
        /// </summary>
        public HttpResponseMessage Put(string url, string json)
        {
            var http = new HttpClient();
            try
            {
                http.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                _token.Recuperar();
                http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);

                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo"));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);
                http.Timeout = TimeSpan.FromSeconds(300);
                return http.PutAsync(url, new StringContent(json, System.Text.Encoding.UTF8, "application/json")).Result;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Authenticated PUT with no body, using the default timeout.
        /// </summary>
        public HttpResponseMessage Put(string url)
        {
            var http = new HttpClient();

            try
            {
                _token.Recuperar();
                http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);

                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo"));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);

                return http.PutAsync(url, null).Result;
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
        /// Passes ensureSuccess false, so error bodies come back as text too.
        /// </summary>
        public string Get(string url, Dictionary<string, object> headers, bool autenticar)
        {
            return Get(url, headers, autenticar, false).Content.ReadAsStringAsync().Result;
        }

        /// <summary>
        /// headers must not be null because it is enumerated directly. Only EnsureSuccessStatusCode
        /// raises HttpRequestException unwrapped. A transport failure surfaces through .Result as
        /// AggregateException, reaches the second catch and is rethrown as is.
        /// </summary>
        public HttpResponseMessage Get(string url, Dictionary<string, object> headers, bool autenticar, bool ensureSuccess)
        {
            HttpResponseMessage httpResponse = null;
            var http = new HttpClient();

            try
            {
                foreach (var item in headers)
                {
                    http.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                }
                if (autenticar)
                {
                    _token.Recuperar();
                    http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);
                }
                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo"));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);
                httpResponse = http.GetAsync(url).Result;

                if (ensureSuccess)
                {
                    httpResponse.EnsureSuccessStatusCode();
                }

                return httpResponse;
            }
            catch (HttpRequestException)
            {
                // httpResponse is set here, so the caller can read the failing status and body
                // from the exception.
                throw new System.Web.Http.HttpResponseException(httpResponse);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Unauthenticated GET with caller headers.
        /// </summary>
        public string Get(string url, Dictionary<string, object> headers)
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
        public string Get(string url)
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
        /// Authenticated GET that returns the message whatever its status.
        /// </summary>
        public HttpResponseMessage GetResponse(string url)
        {
            try
            {
                Dictionary<string, object> headers = new Dictionary<string, object>();
                return Get(url, headers, true, false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Always authenticated; headers are optional.
        /// </summary>
        public HttpResponseMessage Delete(string url, Dictionary<string, object> headers = null)
        {
            var http = new HttpClient();
            try
            {
                if (headers != null)
                {
                    foreach (var item in headers)
                    {
                        http.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                    }
                }

                _token.Recuperar();
                http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);
                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo"));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);
                return http.DeleteAsync(url).Result;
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
        /// DELETE with a JSON body, sent through RestSharp. Authentication is on by default and the
        /// str_response copy is discarded.
        /// </summary>
        public HttpResponseMessage Delete(string url, string jsonContent, Dictionary<string, string> headers = null, bool autenticar = true)
        {
            string str_response = "";
            IRestResponse response = EnviarRequisicao(url, headers, jsonContent, autenticar, ref str_response, Method.DELETE);
            return new HttpResponseMessage(response.StatusCode)
            {
                Content = new StringContent(response.Content, System.Text.Encoding.UTF8, "application/json")
            };
        }

        /// <summary>
        /// headers must not be null. The body is read before the status is checked, and a
        /// non-success status becomes an HttpResponseException that carries the response.
        /// </summary>
        public HttpResponseMessage Patch(string url, Dictionary<string, object> headers, bool autenticar, string json)
        {
            HttpResponseMessage httpResponse = null;
            var http = new HttpClient();

            try
            {
                foreach (var item in headers)
                {
                    http.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                }
                if (autenticar)
                {
                    _token.Recuperar();
                    http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _token.Chave);
                }
                var productValue = new ProductInfoHeaderValue(new ProductHeaderValue("CalmeNo"));
                http.DefaultRequestHeaders.UserAgent.Add(productValue);
                var httpMethod = new HttpMethod("PATCH");

                var request = new HttpRequestMessage(httpMethod, url) { Content = new StringContent(json, System.Text.Encoding.UTF8, "application/json") };

                httpResponse = http.SendAsync(request).Result;
                var responseContent = httpResponse.Content.ReadAsStringAsync().Result;
                httpResponse.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException)
            {
                throw new System.Web.Http.HttpResponseException(httpResponse);
            }
            catch (Exception)
            {
                throw;
            }
            return httpResponse;
        }
    }
}
