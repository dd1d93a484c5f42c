/*
 * Keeps one bearer token for the whole process in static properties and renews it on demand.
 * Recuperar reloads the stored login through TokenBody. It then requests a first token, or a fresh
 * one once the stored expiry has passed. Callers read Chave only after calling it. The token
 * request posts the access code and password as JSON through Http.Post's unauthenticated overload,
 * so fetching a token never calls back into Recuperar. TokenResponse and Content map the reply,
 * whose token and lifetime in minutes go to AtribuirChave.
 */
using LinearMonitorCommons;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Runtime.Serialization;
using System.Web.Http;

namespace MideZo.Model.SGWeb.Autenticacao
{
    public static class Token
    {
        /// <summary>
        /// Local time after which Atualizar requests a new token; AtribuirChave sets it ten minutes
        /// before the server's stated lifetime ends.
        /// </summary>
        public static DateTime DataHoraFimValidade { get; set; }
        /// <summary>
        /// Current bearer token; null or empty means none has been obtained yet, which sends
        /// Recuperar to ObterNovo.
        /// </summary>
        public static string Chave { get; set; }
        public static string CodigoAcesso{ get; set; }

        public static bool Recuperar()
        {
            try
            {
                var tokenBody = new TokenBody();
                // The login is read from the database on every call, so changes to the stored
                // credentials apply to the next token request.
                tokenBody.CarregarConfig();

                if (string.IsNullOrEmpty(Chave))
                    ObterNovo(tokenBody);
                else
                    Atualizar(tokenBody);

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static bool ObterNovo(TokenBody tokenBody)
        {
            var url = $"{Http.BaseUrl}{EndPoint.TOKEN}";
            // Only codigoAcesso and senhaAcesso are serialized, because TokenBody is a data
            // contract and its other properties carry IgnoreDataMember.
            var json = JsonConvert.SerializeObject(tokenBody);

            try
            {
                // The two-argument overload sends no bearer header; it checks the stored login and
                // adds the access-code header instead.
                var response = Http.Post(url, json);

                // Rejected credentials get a message pointing to the integration login settings.
                // Any other non-success status gets the detailed error below, with body, method,
                // status code, URI and time.
                if (response.StatusCode == HttpStatusCode.Unauthorized || response.StatusCode == HttpStatusCode.BadRequest)
                    throw new System.Exception("Ocorreu uma falha na autenticação da conexão com o SGWeb. Por favor, verifique os dados de login em Utilitários> Integrações> SGWeb.");
                if (!response.IsSuccessStatusCode)
                    throw new Exception($"Erro: {response.Content.ReadAsStringAsync().Result}\nMétodo: {response.RequestMessage.Method}" +
                        $"\nCódigo Http: {((int)response.StatusCode)}\nUri: {response.RequestMessage.RequestUri.AbsoluteUri}" +
                        $"\nData/Hora: {Helper.FormataData(DateTime.Now, 2)}");

                var tokenResponse = BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);
                AtribuirChave(tokenResponse.Content.Token, tokenResponse.Content.ExpiraEm, tokenBody.CodigoAcesso);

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
                // Example: if the last fetch returned expiraEm 60, calls in the next 50 minutes
                // reuse Chave, and the first later call fetches a new token.
                if (DateTime.Now > DataHoraFimValidade)
                    ObterNovo(tokenBody);

                return true;
            }
            catch (HttpResponseException ex)
            {
                // A 401 carried in an HttpResponseException leads to one further token request;
                // any other status is rethrown.
                if(ex.Response.StatusCode == HttpStatusCode.Unauthorized)
                    return ObterNovo(tokenBody);
                else
                    throw;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        static void AtribuirChave(string chave, int expiraEm, string codigoAcesso)
        {
            try
            {
                Chave = chave;
                // Subtracting ten minutes renews the token before the server's lifetime runs out.
                // Example: expiraEm 60 gives 50 minutes from now. An expiraEm below 10 gives a
                // time already past, so the next Recuperar fetches again.
                DataHoraFimValidade = DateTime.Now.AddMinutes(expiraEm - 10);
                CodigoAcesso = codigoAcesso;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }

    /// <summary>
    /// Login payload plus the integration flags read from the same database row; only the two
    /// DataMember properties are sent.
    /// </summary>
    [DataContract]
    public class TokenBody
    {
        [DataMember(Name = "codigoAcesso")]
        public string CodigoAcesso { get; set; }

        [DataMember(Name = "senhaAcesso")]
        public string SenhaAcesso { get; set; }

        [IgnoreDataMember]
        public bool UsaEpromo { get; set; }

        [IgnoreDataMember]
        public bool UsaCotacaoWeb { get; set; }

        [IgnoreDataMember]
        public bool UsaCentraNegocios { get; set; }

        [IgnoreDataMember]
        public bool UsaCadastroParceiros { get; set; }

        /// <summary>
        /// Days value from the dias_atualiza_preco column, whose default is 7 when CarregarConfig
        /// creates it.
        /// </summary>
        [IgnoreDataMember]
        public int DiasAtualizaPreco { get; set; }
        

        public void CarregarConfig()
        {
            try
            {
                // The column is added on demand so the select below can read dias_atualiza_preco
                // from tables that lack it.
                if(!DBHelper.ExisteCampoTabela("login_sgweb", "dias_atualiza_preco"))
                    DBHelper.ExecutaInstrucaoSQL("alter table login_sgweb add dias_atualiza_preco smallint(2) not null default 7");

                var sql = "select * from login_sgweb limit 1";

                using (var conexaoBD = DBHelper.ConexaoBD())
                {
                    using (var reader = DBHelper.RecuperaReader(sql, conexaoBD))
                    {
                        // Only the first row counts; flag columns hold 1 for on, and any other
                        // number reads as false.
                        if (reader.Read())
                        {
                            CodigoAcesso = reader.GetString(reader.GetOrdinal("usuario"));
                            SenhaAcesso = reader.GetString(reader.GetOrdinal("senha"));
                            UsaEpromo = reader.GetInt32(reader.GetOrdinal("usa_epromo")) == 1;
                            UsaCotacaoWeb = reader.GetInt32(reader.GetOrdinal("usa_cotacao_web")) == 1;
                            UsaCentraNegocios = reader.GetInt32(reader.GetOrdinal("usa_central_de_negocios")) == 1;
                            UsaCadastroParceiros = reader.GetInt32(reader.GetOrdinal("usa_cadastro_parceiros")) == 1;
                            DiasAtualizaPreco = reader.GetInt32(reader.GetOrdinal("dias_atualiza_preco"));
                        }
                        else
                        {
                            // With no row the login is blank, which ConfiguracaoValida rejects.
                            CodigoAcesso = "";
                            SenhaAcesso = "";
                            UsaEpromo = false;
                            UsaCotacaoWeb = false;
                            UsaCentraNegocios = false;
                            UsaCadastroParceiros = false;
                            DiasAtualizaPreco = 0;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        public bool ConfiguracaoValida()
        {
            try
            {
                if (string.IsNullOrEmpty(CodigoAcesso) && string.IsNullOrEmpty(SenhaAcesso))
                    return false;

                // The access code needs at least 35 characters and the password at most 50,
                // neither with spaces. Example: a 34-character code fails even with a valid
                // password.
                if (CodigoAcesso.Length < 35 || CodigoAcesso.Contains(' ') || SenhaAcesso.Length > 50 || SenhaAcesso.Contains(' '))
                    return false;

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }

    [DataContract]
    public class TokenResponse
    {
        [DataMember(Name = "content")]
        public Content Content { get; set; }
    }

    [DataContract]
    public class Content
    {
        [DataMember(Name = "token")]
        public string Token { get; set; }

        [DataMember(Name = "idUsuario")]
        public string IdUsuario { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; set; }

        [DataMember(Name = "email")]
        public string Email { get; set; }

        [DataMember(Name = "idEmpresa")]
        public int IdEmpresa { get; set; }

        private string validadoDe;
        [DataMember(Name = "validoDe")]
        public string ValidoDe
        {
            // Keeps the first ten characters and the eight starting at index 11. This drops the
            // character at index 10 and anything after index 18, so a date-separator-time text
            // becomes date, space, time. A value shorter than 19 characters makes the getter
            // throw.
            get { return validadoDe.Substring(0, 10) + " " + validadoDe.Substring(11, 8); }
            set { validadoDe = value; }
        }

        private string validadoAte;
        [DataMember(Name = "validoAte")]
        public string ValidoAte
        {
            get { return validadoAte.Substring(0, 10) + " " + validadoAte.Substring(11, 8); }
            set { validadoAte = value; }
        }

        /// <summary>
        /// Token lifetime in minutes, used by AtribuirChave to set the expiry.
        /// </summary>
        [DataMember(Name = "expiraEm")]
        public int ExpiraEm { get; set; }
    }
}
