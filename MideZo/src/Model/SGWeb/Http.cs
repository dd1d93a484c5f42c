/*
 * Wraps the HTTP calls made to the integration service, each on a new HttpClient that blocks on
 * .Result. Every request reads the base URL from the login_sgweb table and sends a User-Agent
 * built from the service name and assembly version. Authenticated calls first run Token.Recuperar
 * and send Token.Chave as a bearer header. The unauthenticated Post instead checks the stored
 * login and sends the access code in a header. Failures pass through TrataErro, which keeps
 * messages that start with '{' and replaces others with a JSON connectivity message.
 * ResultadoPaginado maps paged list replies.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Net.Http;
using System.Net.Http.Headers;
using static EvneNex.Repositorio;
using EvneNex.DB;
using System.Data;

namespace MideZo.Model.SGWeb
{
    public class Http
    {
        public const string CODIGOS_FALHA_CONEXAO = "401,408,502,503,504";

        /// <summary>
        /// Read from the database on each access. Surrounding spaces and one trailing '/' are
        /// removed, so endpoint paths that begin with '/' join with a single slash. With no row the
        /// result is an empty string.
        /// </summary>
        public static string BaseUrl
        {
            get
            {
                try
                {
                    var sql = "select url_base from login_sgweb limit 1";

                    using (var conexaoBD = DBHelper.ConexaoBD())
                    {
                        using (var reader = DBHelper.RecuperaReader(sql, conexaoBD))
                        {
                            if (reader.Read())
                            {
                                var urlBase = reader.GetString(reader.GetOrdinal("url_base")).Trim();
                                // Example: ' host/api/ ' becomes 'host/api'; only one trailing
                                // slash is removed, so 'host/api//' becomes 'host/api/'.
                                return urlBase.EndsWith("/") ? urlBase.Remove(urlBase.Length - 1, 1) : urlBase;
                            }
                            else
                                return "";
                        }
                    }
                }
                catch (Exception ex)
                {
                    throw;
                }
            }
        }

        /// <summary>
        /// Sends json as a UTF-8 application/json body and returns the response whatever its
        /// status; a non-success reply does not throw. When entidade is given, it records the
        /// response before it is returned.
        /// </summary>
        public static HttpResponseMessage Post(string url, string json, bool autenticar, IEntidadeIntegracao entidade)
        {
            HttpResponseMessage response = null;
            var client = new HttpClient();

            try
            {
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                // autenticar picks the credential: a bearer token, or the stored access code in a
                // header.
                if (autenticar)
                {
                    // Must run before Token.Chave is read, since it obtains or renews the token.
                    Token.Recuperar();

                    client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Token.Chave);
                }
                else
                {
                    var tokenBody = new TokenBody();
                    tokenBody.CarregarConfig();

                    // The thrown message begins with '{', so TrataErro passes it through
                    // unchanged.
                    if (!tokenBody.ConfiguracaoValida())
                        throw new MonitorException("{\"mensagem\": \"Dados para login na integração com o PrivaDex não configurados.\"}", MonitorExceptionEnum.Types.Erro);

                    client.DefaultRequestHeaders.Add("Linear-CodigoAcesso", tokenBody.CodigoAcesso);
                }

                var productInformation = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                client.DefaultRequestHeaders.UserAgent.Add(productInformation);

                // Blocks until the reply arrives; callers check the status themselves.
                response = client.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;

                if (entidade != null)
                    entidade.RegistrarLogEnvio(response);

                return response;
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Without an entity nothing is logged. Calling TrataErro again here returns the same
        /// exception, because what the inner overload throws either starts with '{' or has no inner
        /// exception.
        /// </summary>
        public static HttpResponseMessage Post(string url, string json, bool autenticar)
        {
            try
            {
                return Post(url, json, autenticar, null);
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }


        /// <summary>
        /// Unauthenticated form, used for the token request in Token.ObterNovo.
        /// </summary>
        public static HttpResponseMessage Post(string url, string json)
        {
            try
            {
                return Post(url, json, false);
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Always authenticated with the bearer token; returns the response whatever its status and
        /// logs it through entidade when one is given.
        /// </summary>
        public static HttpResponseMessage Put(string url, string json, IEntidadeIntegracao entidade)
        {
            HttpResponseMessage response = null;
            var client = new HttpClient();

            try
            {
                client.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));

                Token.Recuperar();

                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Token.Chave);

                var productInformation = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                client.DefaultRequestHeaders.UserAgent.Add(productInformation);

                response = client.PutAsync(url, new StringContent(json, Encoding.UTF8, "application/json")).Result;

                if (entidade != null)
                    entidade.RegistrarLogEnvio(response);

                return response;
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        public static HttpResponseMessage Put(string url, string json)
        {
            try
            {
                return Put(url, json, null);
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Sends an empty body. An HttpRequestException reaches the caller unchanged instead of
        /// going through TrataErro.
        /// </summary>
        public static HttpResponseMessage Put(string url)
        {
            try
            {
                return Put(url, "");
            }
            catch (HttpRequestException ex)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Returns the response body as text. Caller headers are added first, then the bearer
        /// header and the User-Agent.
        /// </summary>
        public static string Get(string url, Dictionary<string, object> headers)
        {
            HttpResponseMessage response = null;
            string responseJson = "";
            var client = new HttpClient();

            try
            {
                foreach (var item in headers)
                {
                    client.DefaultRequestHeaders.Add(item.Key, item.Value.ToString());
                }

                Token.Recuperar();

                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Token.Chave);

                var productInformation = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                client.DefaultRequestHeaders.UserAgent.Add(productInformation);

                response = client.GetAsync(url).Result;
                // The body is read before the status check, so it is captured for failed replies
                // too.
                responseJson = response.Content.ReadAsStringAsync().Result;

                // A non-success status throws HttpRequestException. The catch below turns it into
                // an HttpResponseException that carries the response, so callers can inspect its
                // status.
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException ex)
            {
                //Ignorar falha de conexão quando dispara mensagem de falha  E dispensar o organizador de mensagens no log
                throw new System.Web.Http.HttpResponseException(response);
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }

            return responseJson;
        }

        public static string Get(string url)
        {
            try
            {
                var headers = new Dictionary<string, object>();
                return Get(url, headers);
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Authenticated delete, sent without an Accept header; returns the response whatever its
        /// status and logs it through entidade when one is given.
        /// </summary>
        public static HttpResponseMessage Delete(string url, IEntidadeIntegracao entidade)
        {
            HttpResponseMessage response = null;
            var client = new HttpClient();

            try
            {
                Token.Recuperar();

                client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", Token.Chave);

                var productInformation = new ProductInfoHeaderValue(new ProductHeaderValue(Ini.NomeServicoMonitor, Assembly.GetExecutingAssembly().GetName().Version.ToString()));
                client.DefaultRequestHeaders.UserAgent.Add(productInformation);

                response = client.DeleteAsync(url).Result;

                if (entidade != null)
                    entidade.RegistrarLogEnvio(response);

                return response;
            }
            catch (HttpRequestException ex)
            {
                //Ignorar falha de conexão quando dispara mensagem de falha  E dispensar o organizador de mensagens no log
                throw;
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// HttpRequestException passes through unchanged, as in the inner overload.
        /// </summary>
        public static HttpResponseMessage Delete(string url)
        {
            try
            {
                return Delete(url, null);
            }
            catch (HttpRequestException ex)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw TrataErro(ex);
            }
        }

        /// <summary>
        /// Builds the exception to throw. A message starting with '{' is already user-facing JSON
        /// and is kept, as is any exception without an inner one. Otherwise this method throws a
        /// new JSON-message exception itself, picked by whether the internet is reachable, and the
        /// original exception is not carried along.
        /// </summary>
        static Exception TrataErro(Exception ex)
        {
            //Mantém mensagens amigáveis do sistema
            if (ex.Message.Substring(0, 1) == "{" || ex.InnerException == null)
                return ex;

            if (!Helper.ConectadoInternet())
                throw new Exception("{\"mensagem\": \"Não foi possível executar a integração devido a falha no acesso a Internet. Verifique sua conexão e aguarde pela integração.\"}");
            else
                throw new Exception("{\"mensagem\": \"Não foi possível executar a integração.\nVerifique sua conexão de rede e caso o serviço não seja restabelecido, entre em contato com o suporte técnico.\"}");
        }
    }

    /// <summary>
    /// Shape of a paged list reply: the items plus the page index and whether another page follows.
    /// </summary>
    public sealed class ResultadoPaginado<T> where T : BaseModel, new()
    {
        [DataMember(Name = "pagination")]
        public Paginacao Pagination { get; set; }

        [DataMember(Name = "items")]
        public List<T> Items { get; set; }

        public sealed class Paginacao
        {
            [DataMember(Name = "pageIndex")]
            public int PageIndex { get; set; }

            [DataMember(Name = "hasNextPage")]
            public bool HasNextPage { get; set; }
        }
    }

}
