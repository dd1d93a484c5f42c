/*
 * Builds and sends the HTTP calls of the I2 integration, blocking on each task's Result. Every URL
 * is BaseUrl plus "linear/" plus the resource. It is followed by RecuperaInformacoesSeguranca's
 * query string, and any further parameters are appended after it with "&". EnviarArquivo reads a
 * local file as Windows-1252 text, wraps it in the content/Content JSON and sends it through Post.
 * EnviarPDF uploads a file as multipart form data. Both delete the local file after a success
 * status and throw with the response body otherwise, so a failed file stays on disk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using static EvneNex.Repositorio;

namespace MideZo.Model.I2
{
    public class Request
    {
        /// <summary>
        /// Used directly as the URL segment through ToString, so the lowercase member names are
        /// part of the address: Entidade.dav gives "{BaseUrl}linear/dav".
        /// </summary>
        public enum Entidade
        {
            produto,
            desconto,
            categoria,
            retorno,
            dav,
            cliente
        }

        public static bool EnviarArquivo(string diretorio, Entidade tipoEntidade, Configuracao config)
        {
            string url = $"{config.BaseUrl}linear/{tipoEntidade}";

            content content = new content();
            content.Content = new Content();
            content.Content.ContentType = "application/xml";
            content.Content.FileName = Path.GetFileName(diretorio);
            // A missing file leaves Payload null, which the check below turns into an exception,
            // the same as an empty file.
            if (File.Exists(diretorio))
            {
                using (var sr = new StreamReader(diretorio, Encoding.GetEncoding(1252)))
                {
                    // Double quotes in the text become single quotes, so version="1.0" is sent as
                    // version='1.0'.
                    content.Content.Payload = sr.ReadToEnd().Replace('"', '\'');
                }
            }

            if (string.IsNullOrEmpty(content.Content.Payload))
            {
                throw new Exception("Erro na leitura do arquivo: " + diretorio);
            }

            // Newtonsoft honours the DataMember names, producing
            // {"content":{"Content-Type":"application/xml","file_name":...,"payload":...}}.
            string json = JsonConvert.SerializeObject(content);

            var response = Post(url, json, config);

            if (response.IsSuccessStatusCode)
            {
                if (File.Exists(diretorio))
                {
                    File.Delete(diretorio);
                }
            }
            else
            {
                string mensagem = response.Content.ReadAsStringAsync().Result;

                throw new Exception("Ocorreu um erro ao transmitir o arquivo: " + diretorio + " \n\nErro: " + mensagem);
            }

            // Returns only true; every failure surfaces as an exception instead.
            return true;
        }


        /// <summary>
        /// Envia DDV em PDF.
        /// </summary>
        /// <param name="diretorio"></param>
        /// <param name="tipoEntidade"></param>
        /// <param name="config"></param>
        /// <param name="numeroPedido"></param>
        /// <returns></returns>
        public static bool EnviarPDF(string diretorio, Entidade tipoEntidade, Configuracao config, string numeroPedido)
        {
            MultipartFormDataContent multiContent = null;
            StreamContent file = null;
            try
            {

                HttpClient client = new HttpClient();
                string recurso = $"{config.BaseUrl}linear/{tipoEntidade}/{numeroPedido}";
                // The order number is a path segment, and the file name goes after the
                // credentials, e.g.
                // "{BaseUrl}linear/dav/123?prefixo=..&usuario=..&access_token=..&filename=a.pdf".
                Uri url = new Uri(recurso + RecuperaInformacoesSeguranca(config) + "&filename=" + Path.GetFileName(diretorio));

                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
                // The uploads send wsid 0, while the order listing in ListaPedidos sends wsid 1.
                client.DefaultRequestHeaders.Add("wsid", "0");
                ProductInfoHeaderValue productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                client.DefaultRequestHeaders.UserAgent.Add(productValue);

                multiContent = new MultipartFormDataContent();
                file = new StreamContent(File.OpenRead(diretorio));
                multiContent.Add(file, "file", Path.GetFileName(diretorio));
                multiContent.Headers.ContentType = new MediaTypeHeaderValue("application/pdf");

                var result = client.PostAsync(url, multiContent).Result;

                multiContent = null;
                file = null;

                if (result.IsSuccessStatusCode)
                {
                    if (File.Exists(diretorio))
                    {
                        File.Delete(diretorio);
                    }
                }
                else
                {
                    string mensagem = result.Content.ReadAsStringAsync().Result;

                    throw new Exception("Ocorreu um erro ao transmitir o arquivo: " + diretorio + " \n\nErro: " + mensagem);
                }

            }
            finally
            {
                multiContent = null;
                file = null;
            }
            return true;
        }

        private static HttpResponseMessage Post(string url, string json, Configuracao config)
        {
            HttpClient client = new HttpClient();
            client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
            client.DefaultRequestHeaders.Add("wsid", "0");
            ProductInfoHeaderValue productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
            client.DefaultRequestHeaders.UserAgent.Add(productValue);
            // The body is encoded as Windows-1252 while labelled application/json.
            Uri u = new Uri(url + RecuperaInformacoesSeguranca(config));
            return client.PostAsync(u, new StringContent(json, Encoding.GetEncoding(1252), "application/json")).Result;
        }

        /// <summary>
        /// Each dictionary entry becomes a default request header with its value's ToString.
        /// Parametros is appended after the credential query, so it should start with "&amp;" or be
        /// empty.
        /// </summary>
        public static HttpResponseMessage Get(string url, Dictionary<string, object> headers, Configuracao config, string Parametros)
        {
            HttpResponseMessage retorno = null;
            HttpClient client = new HttpClient();
            try
            {
                foreach (var item in headers)
                {
                    client.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                }
                ProductInfoHeaderValue productValue = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor));
                client.DefaultRequestHeaders.UserAgent.Add(productValue);
                Uri u = new Uri(url + RecuperaInformacoesSeguranca(config) + Parametros);
                retorno = client.GetAsync(u).Result;
                return retorno;
            }
            catch (HttpRequestException)
            {
                throw new System.Web.Http.HttpResponseException(retorno);
            }
        }

        public static HttpResponseMessage Get(string url, Dictionary<string, object> headers, Configuracao config)
        {
            return Get(url, headers, config, "");
        }

        /// <summary>
        /// Starts with "?", so it must come right after the path and before any "&amp;" parameters.
        /// For Observacao "abc", Usuario "u" and Token "t" it returns
        /// "?prefixo=abc&amp;usuario=u&amp;access_token=t".
        /// </summary>
        private static string RecuperaInformacoesSeguranca(Configuracao config)
        {
            return $"?prefixo={config.Observacao}&usuario={config.Usuario}&access_token={config.Token}";
        }

    }
}
