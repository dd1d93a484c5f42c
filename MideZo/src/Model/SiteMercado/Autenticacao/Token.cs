/*
 * Keeps one process-wide access key for the Site Mercado integration in static state and renews it
 * when needed. Recuperar loads the client id and secret into a request body. With no key held it
 * requests a new one. With a key held, Atualizar requests a new one only after the stored expiry
 * has passed. A successful reply is deserialized, and AtribuirChave writes its key and adjusted
 * expiry to the shared static properties. Failures come out as exceptions, not as a false return.
 */
using MideZo.Model.I2;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Renci.SshNet.Messages.Authentication;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.SiteMercado.Autenticacao
{
    public static class Token
    {
        /// <summary>
        /// Written only by AtribuirChave; until the first key arrives it holds DateTime.MinValue.
        /// </summary>
        public static DateTime DataHoraFimValidade { get; set; }
        /// <summary>
        /// A null or empty value means no key has been obtained, which sends Recuperar down the
        /// ObterNovo path.
        /// </summary>
        public static string Chave { get; set; }

        /// <summary>
        /// Recupera a chave de autenticação
        /// </summary>
        /// <returns></returns>
        public static bool Recuperar()
        {
            try
            {
                // The body is rebuilt on every call and carries only the client id and secret;
                // username, password, grant type and refresh token stay unset.
                TokenBody token = new TokenBody();
                token.CarregaConfiguracao();

                if (string.IsNullOrEmpty(Chave))
                {
                    ObterNovo(token);
                }
                else
                {
                    Atualizar(token);
                }

                // Returns true whenever it returns; any failure propagates to the caller.
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static bool ObterNovo(TokenBody tokenBody)
        {
            try
            {
                // Posts the body as JSON to the base URL plus the token endpoint; .Result blocks
                // until the response arrives.
                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}{EndPoint.TOKEN}", JsonConvert.SerializeObject(tokenBody));

                // A 401 or 400 is reported as a login problem with a user-facing message. Any
                // other non-success code gets a diagnostic message with the body, method, status,
                // URI and time.
                if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized || response.StatusCode == System.Net.HttpStatusCode.BadRequest)
                {
                    throw new Exception("Ocorreu uma falha na autenticação da conexão com o Site Mercado. Por favor, verifique os dados de login em Utilitários> Integrações> Site Mercado.");
                }
                else if(response.IsSuccessStatusCode == false)
                {
                    throw new Exception($"Erro: {response.Content.ReadAsStringAsync().Result}\n" +
                        $"Método: {response.RequestMessage.Method}\n"+
                        $"Código Http: {(int)response.StatusCode}\n"+
                        $"Uri: {response.RequestMessage.RequestUri.AbsoluteUri}\n"+
                        $"Data/Hora: {Helper.FormataData(DateTime.Now,2)}");
                }

                TokenResponse retorno = BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

                // Stores the key and its expiry in the shared static state; nothing else from the
                // response is kept.
                AtribuirChave(retorno.Token, retorno.ExpiresIn);

                return true;

            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static bool Atualizar(TokenBody tokenBody)
        {
            try
            {
                // Before the stored expiry passes, the held key is kept and no request is made.
                if(DateTime.Now > DataHoraFimValidade)
                {
                    ObterNovo(tokenBody);
                }
                return true;
            }
            catch (System.Web.Http.HttpResponseException httpEx)
            {
                // A 401 leads to one more ObterNovo call, whose result is returned; any other
                // status is rethrown.
                if (httpEx.Response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                {
                    return ObterNovo(tokenBody);
                }

                throw;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static void AtribuirChave(string chave, int expiraEm)
        {
            try
            {
                Chave = chave;
                // The expiry is moved one hour earlier. For example, an expires_in of 7200 gives
                // now plus 3600 seconds. An expires_in below 3600 gives a time already past, so
                // the next Atualizar requests again.
                DataHoraFimValidade = DateTime.Now.AddSeconds((expiraEm - 3600));
            }
            catch (Exception ex)
            {
                throw;
            }
        }

    }

    [DataContract]
    public class TokenBody
    {
        [DataMember(Name = "username")]
        public string Username { get; set; }
        [DataMember(Name = "password")]
        public string Password { get; set; }
        [DataMember(Name = "grant_type")]
        public string GrantType { get; set; }
        [DataMember(Name = "client_id")]
        public string ClientId { get; set; }
        [DataMember(Name = "client_secret")]
        public string ClientSecret { get; set; }
        [DataMember(Name = "refresh_token")]
        public string RefreshToken { get; set; }


        public void CarregaConfiguracao()
        {
            // The client id and secret come from the stored integration settings.
            Integracao integracao = Integracao.TokenSiteMercadoiFood();

            ClientId = integracao.IdCliente;
            ClientSecret = integracao.ClienteSecrect;
        }

        /// <summary>
        /// Checa se existe configurações de integração.
        /// </summary>
        /// <returns></returns>
        public static bool ExisteConfiguracao()
        {
            try
            {
                TokenBody token = new TokenBody();
                token.CarregaConfiguracao();

                // True only when both the id and the secret are non-empty.
                return !string.IsNullOrEmpty(token.ClientId) && !string.IsNullOrEmpty(token.ClientSecret);
            }
            catch
            {
                throw;
            }
        }
    }

    [DataContract]
    public class TokenResponse
    {
        [DataMember(Name = "access_token")]
        public string Token { get; set; }
        [DataMember(Name = "expires_in")]
        public int ExpiresIn { get; set; }
    }
}
