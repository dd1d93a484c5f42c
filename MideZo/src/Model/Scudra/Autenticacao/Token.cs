/*
 * Obtains and caches a Scudra authentication token. Recuperar loads the credentials into a
 * TokenBody. It requests a new token when no key is cached; otherwise it calls Atualizar, which
 * requests one again only after the stored expiry has passed. The key and its expiry live in
 * static properties, so all callers in the process share one token. TokenBody also reports whether
 * credentials are configured, and TokenResponse holds the deserialised reply.
 */
using Newtonsoft.Json;
using System;
using System.Runtime.Serialization;

namespace MideZo.Model.Scudra.Autenticacao
{
    public static class Token
    {
        public static DateTime DataHoraFimValidade { get; set; }
        public static string Chave { get; set; }

        /// <summary>
        /// Verificar se todos os dados necessárias estão configurados e realiza a atualizacao do Token
        /// </summary>
        public static bool Recuperar()
        {
            try
            {  
                var body = new TokenBody();
                body.CarregarConfig();

                // A null or empty key means no token has been stored yet.
                if (string.IsNullOrEmpty(Token.Chave))
                    ObterNovo(body);
                else
                    Atualizar(body);

                // Returns true only on success; failures reach the caller as exceptions, never as
                // false.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
       
        private static bool ObterNovo(TokenBody tokenBody)
        {
            try
            {
                var response = Http.Post(string.Format("{0}{1}", Http.BaseUrl, EndPoint.TOKEN), JsonConvert.SerializeObject(tokenBody));

                // A 401 or 400 response is reported as a bad login. Other non-success codes throw
                // with the body, method, status, URI and time.
                if (response.StatusCode == System.Net.HttpStatusCode.Unauthorized || response.StatusCode == System.Net.HttpStatusCode.BadRequest)
                    throw new Exception("Ocorreu uma falha na autenticação da conexão com a Scudra. Por favor, verifique os dados de login em Utilitários> Integrações> Scudra.");
                else if (!response.IsSuccessStatusCode)
                    throw new Exception($"Erro: {response.Content.ReadAsStringAsync().Result}\nMétodo: {response.RequestMessage.Method}\nCódigo Http: {(int)response.StatusCode}\nUri: {response.RequestMessage.RequestUri.AbsoluteUri}\nData/Hora: {LinearMonitorCommons.Helper.FormataData(DateTime.Now, LinearMonitorCommons.Helper.TipoUsoData.DATA_HORA)}");

                TokenResponse tokenResponse = LinearMonitorCommons.Model.BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);
                AtribuirChave(tokenResponse.Token, tokenResponse.ExpiresIn);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static bool Atualizar(TokenBody tokenBody)
        {
            try
            {
                // Compares against the expiry that AtribuirChave already moved an hour earlier.
                if (DateTime.Now > Token.DataHoraFimValidade)
                    ObterNovo(tokenBody);

                return true;
            }
            catch (System.Web.Http.HttpResponseException hex)
            {
                // An unauthorized response gets one retry for a new token; other status codes are
                // rethrown.
                if (hex.Response.StatusCode == System.Net.HttpStatusCode.Unauthorized)
                    return ObterNovo(tokenBody);
                else
                    throw;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static void AtribuirChave(string chave, int expiraEm)
        {
            try
            {
                Chave = chave;
                // The expiry is set one hour early: for example, expires_in 7200 makes the key
                // count as expired after 3600 seconds. If expires_in is 3600 or less, the expiry
                // is already past, so the next Recuperar requests a new token.
                DataHoraFimValidade = DateTime.Now.AddSeconds(expiraEm - 3600);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

    [DataContract]
    public class TokenBody
    {
        /// <summary>
        /// Because of DataMember, the JSON posted by ObterNovo uses the names "username" and
        /// "password".
        /// </summary>
        [DataMember(Name = "username")]
        public string UserName { get; set; }
        [DataMember(Name = "password")]
        public string Password { get; set; }

        public void CarregarConfig()
        {
            var integracao = Integracao.TokenScudra();

            UserName = integracao.Usuario;
            Password = integracao.Senha;
        }

        public static bool ExisteConfiguracao()
        {
            try
            {
                // When the integracao table does not exist, returns false without trying to load
                // credentials.
                if (LinearMonitorCommons.Model.BaseModel.TabelaExiste("integracao"))
                {
                    var body = new TokenBody();
                    body.CarregarConfig();

                    // Both the user and the password must be non-empty for the configuration to
                    // count.
                    if (string.IsNullOrEmpty(body.Password) || string.IsNullOrEmpty(body.UserName))
                        return false;

                    return true;
                }
                else
                    return false;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

    [DataContract]
    public class TokenResponse
    {
        [DataMember(Name = "token")]
        public string Token { get; set; }
        /// <summary>
        /// A number of seconds, which AtribuirChave adds to the current time.
        /// </summary>
        [DataMember(Name = "expires_in")]
        public int ExpiresIn { get; set; }
    }
}
