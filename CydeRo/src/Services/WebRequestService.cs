using System;
using System.IO;
using System.Net;
using CydeRo.Interfaces;
using Newtonsoft.Json;

namespace CydeRo.Services
{
    /// <summary>
    /// Requisições ao serviço WSLinear: envia o corpo JSON e devolve a resposta desserializada em T
    /// (null quando não há resposta). retornoWS recebe o texto da resposta ou a mensagem de erro.
    /// </summary>
    public class WebRequestService : IWebRequestService
    {
        public T WRequest<T>(Uri uri, byte[] jsonDataBytes, string contentType, string method, ref string retornoWS, string strAuthorization = "", TimeSpan timeOut = default(TimeSpan)) where T : class
        {
            try
            {
                HttpWebRequest req = (HttpWebRequest)WebRequest.Create(uri);
                req.CookieContainer = new CookieContainer();
                req.Accept = "*/*";
                req.AllowAutoRedirect = true;
                req.UserAgent = "http_requester/0.1";
                req.Timeout = timeOut == default(TimeSpan) ? 25000 : (int)timeOut.TotalMilliseconds;
                req.ContentType = contentType;
                req.Method = method;

                if (strAuthorization.Trim() != "")
                {
                    req.PreAuthenticate = true;
                    req.Headers.Add("Authorization", strAuthorization);
                }

                if ((method == "POST" || method == "PUT" || method == "DELETE") && jsonDataBytes != null)
                {
                    req.ContentLength = jsonDataBytes.Length;
                    using (Stream requestStream = req.GetRequestStream())
                        requestStream.Write(jsonDataBytes, 0, jsonDataBytes.Length);
                }

                using (HttpWebResponse resp = (HttpWebResponse)req.GetResponse())
                using (StreamReader sr = new StreamReader(resp.GetResponseStream()))
                {
                    retornoWS = sr.ReadToEnd();
                }

                return string.IsNullOrEmpty(retornoWS) ? null : JsonConvert.DeserializeObject<T>(retornoWS);
            }
            catch (WebException ex)
            {
                retornoWS = "Erro: " + ex.Message;
                if (ex.Response != null)
                    using (StreamReader sr = new StreamReader(ex.Response.GetResponseStream()))
                        retornoWS += " " + sr.ReadToEnd();
                return null;
            }
        }
    }
}
