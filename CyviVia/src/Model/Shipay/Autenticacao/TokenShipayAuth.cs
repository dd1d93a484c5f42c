/*
 * Obtains, caches and renews a Shipay access token for one branch and register. The constructor
 * resolves the client id and integration settings, then Carregar reads an unexpired encrypted
 * token pair from shipay_auth_tokens; if there is none, it calls GerarNovos to authenticate
 * afresh. Recuperar checks the pair and renews it as needed: it generates tokens when either key
 * is missing, and refreshes them once the stored expiry has passed, falling back to full
 * authentication if the refresh throws. GerarNovos and Refresh both set the expiry from a minute
 * count in shipay_configuracoes and then persist the pair through Atualizar.
 */
using CyviVia.Enums;
using CyviVia.Exceptions.Shipay;
using CyviVia.Extensions;
using CyviVia.Interfaces;
using System;
using System.Collections.Generic;
using System.Data;
using System.Net;
using System.Net.Http;
using Newtonsoft.Json;
using EvneNex.Model;
using EvneNex.DB;
using CyviVia.Logging;
using CyviVia.Logging.Shipay;
using CyviVia.Criptografia;

namespace CyviVia.Model.Shipay.Autenticacao
{
    internal class TokenShipayAuth : IToken
    {
        private readonly Integracao _integracao;
        private readonly Http _http;
        /// <summary>
        /// Client id looked up for this register and branch. It is sent as client_id when
        /// generating tokens, while the integration's own ClientId goes in access_key.
        /// </summary>
        private readonly string _clientId;
        private readonly TokenBuilder _tkBuilder;
        /// <summary>
        /// Fields are assigned before Carregar because Carregar may call GerarNovos, which needs
        /// _integracao, _http and _clientId.
        /// </summary>
        public TokenShipayAuth(TokenBuilder tokenBuilder)
        {
            _tkBuilder = tokenBuilder;
            _clientId =  CadECF.BuscarClientID(tokenBuilder.Caixa, tokenBuilder.Filial);
            _integracao = new Integracao(Pagamento.SHIPAY, tokenBuilder.Filial);
            _http = new Http(this);

            Carregar();
        }
        public string Chave { get; private set; }
        private string ChaveRefresh { get; set; }
        /// <summary>
        /// Local time after which Recuperar refreshes the pair; it is computed as now plus the
        /// configured number of minutes.
        /// </summary>
        private DateTime DataHoraFimValidade { get; set; }

        /// <summary>
        /// Maps a null value to DBNull.Value so the parameter carries SQL NULL.
        /// </summary>
        private static void AdicionarParametro(IDbCommand command, string nome, object valor)
        {
            var parametro = command.CreateParameter();
            parametro.ParameterName = nome;
            parametro.Value = valor ?? DBNull.Value;
            command.Parameters.Add(parametro);
        }

        private void Carregar()
        {
            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.EpsilonLocal))
                using (var cmd = conn.CreateCommand())
                {
                    // curdate() compares as midnight of today, so a row that expired earlier today
                    // still matches; Recuperar then sees it as expired and refreshes it.
                    cmd.CommandText = "select * from shipay_auth_tokens where loja = @loja and caixa = @caixa and expiration_date > curdate() limit 1";
                    AdicionarParametro(cmd, "@loja", _tkBuilder.Filial);
                    AdicionarParametro(cmd, "@caixa", _tkBuilder.Caixa);
                    using (var dr = cmd.ExecuteReader())
                    {
                        if (dr.Read())
                        {

                            // Tokens are stored encrypted and decrypted on load; the column name
                            // acess_token must match the one Atualizar writes.
                            Chave = CriptografiaHelper.Descriptografar(dr["acess_token"].ToString());
                            ChaveRefresh = CriptografiaHelper.Descriptografar(dr["refresh_token"].ToString());
                            DataHoraFimValidade = (DateTime)dr["expiration_date"];
                        }
                        else
                        {
                            // No usable row, so authenticate now, which also saves the new pair.
                            // Any exception here, including PDVNaoAutenticadoException, is logged
                            // below and rethrown out of the constructor.
                            GerarNovos();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, "Ocorreu um erro inesperado ao carregar shipay_auth_tokens", true);
                throw;
            }
        }

        private void Atualizar()
        {
            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.EpsilonLocal))
                using (var cmd = conn.CreateCommand())
                {
                    // REPLACE INTO overwrites a row that clashes on a primary or unique key
                    // instead of failing, so repeated saves update the stored pair.
                    cmd.CommandText =
                        "replace into shipay_auth_tokens (loja,caixa,acess_token,refresh_token,expiration_date) " +
                        "values(@loja,@caixa,@acess_token,@refresh_token,@expiration_date)";
                    AdicionarParametro(cmd, "@loja", this._tkBuilder.Filial);
                    // A null register code is stored as an empty string.
                    AdicionarParametro(cmd, "@caixa", this._tkBuilder.Caixa ?? string.Empty);
                    AdicionarParametro(cmd, "@acess_token", CriptografiaHelper.Criptografar(Chave));
                    AdicionarParametro(cmd, "@refresh_token", CriptografiaHelper.Criptografar(ChaveRefresh));
                    // Written as culture-independent 24-hour text so the stored datetime does not
                    // depend on the machine's regional settings.
                    AdicionarParametro(cmd, "@expiration_date", DataHoraFimValidade.ToString("yyyy-MM-dd HH:mm:ss"));
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Verifica se o toke está expirado e gera um novo caso sim
        /// </summary>
        public bool Recuperar()
        {
            // If either key is missing, this forces full authentication; a refresh is only tried
            // when both keys exist.
            if (string.IsNullOrEmpty(Chave) || string.IsNullOrEmpty(ChaveRefresh))
            {
                GerarNovos();
            }
            else
            {
                // For an expired pair, refresh is tried first. Any exception from Refresh,
                // including a 401 or an unreadable timeout, falls back to GerarNovos, whose own
                // exceptions propagate.
                if (DateTime.Now >= DataHoraFimValidade)
                {
                    try
                    {
                        Refresh();

                    }
                    catch
                    {
                        GerarNovos();
                    }
                }
            }

            // Always returns true; failures surface only as exceptions.
            return true;
        }

        private void Refresh()
        {
            _integracao.RecarregarDados();
            var headers = new Dictionary<string, string>();
            // The refresh call authenticates with the refresh token rather than the access token,
            // and posts an empty body.
            headers.Add("authorization", "Bearer " + this.ChaveRefresh);

            var response = _http.Post(_integracao.BaseUrl.CombineUrl("v2/refresh-token"), headers, false, "", false);

            // A 401 means the refresh token was rejected; Recuperar catches this and
            // re-authenticates with the keys.
            if(response.StatusCode == HttpStatusCode.Unauthorized)
            {
                throw new PDVNaoAutenticadoException();
            }
            // Any other non-success status throws HttpRequestException, which Recuperar also
            // handles by regenerating.
            response.EnsureSuccessStatusCode();
            var tokenRecebido = BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokenRecebido.AccessToken;
            ChaveRefresh  = tokenRecebido.RefreshToken;

            var dbSelect = "select timeot_refresh_minutos from shipay_configuracoes where id = 1";

            using (var dbConnection = DBHelper.ConexaoBD(BancoConexao.EpsilonLocal))
            using (var dbCommand = dbConnection.CreateCommand())
            {
                dbCommand.CommandText = dbSelect;
                // The timeout is read in minutes from configuration row id 1; for example, 30
                // gives an expiry 30 minutes from now. The cast throws if the value is null or not
                // an int.
                var tempoTimeOut = (int)dbCommand.ExecuteScalar();
                DataHoraFimValidade = DateTime.Now.AddMinutes(tempoTimeOut);
            }

            // Persisted only after all three fields are updated, so the stored row matches the
            // in-memory state.
            Atualizar();
        }
        private void GerarNovos()
        {
            _integracao.RecarregarDados();
            // access_key and secret_key come from the freshly reloaded integration settings;
            // client_id is the per-register value from the constructor.
            var autentKeys = new AuthenticationKeys { AcessKey = _integracao.ClientId, ClientId = _clientId, SecretKey = _integracao.ClientSecret };

            var response = _http.Post(_integracao.BaseUrl.CombineUrl("pdvauth"), null, false, JsonConvert.SerializeObject(autentKeys), false);

            if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                // Unlike in Refresh, this 401 is not caught inside the class, so it reaches the
                // caller of Recuperar or of the constructor.
                throw new PDVNaoAutenticadoException();
            }
            response.EnsureSuccessStatusCode();
            // .Result blocks the calling thread until the response body has been read.
            var tokenRecebido = BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokenRecebido.AccessToken;
            ChaveRefresh = tokenRecebido.RefreshToken;

            var dbSelect = "select timeot_refresh_minutos from shipay_configuracoes where id = 1";

            using (var dbConnection = DBHelper.ConexaoBD(BancoConexao.EpsilonLocal))
            using (var dbCommand = dbConnection.CreateCommand())
            {
                dbCommand.CommandText = dbSelect;
                var tempoTimeOut = (int)dbCommand.ExecuteScalar();
                DataHoraFimValidade = DateTime.Now.AddMinutes(tempoTimeOut);
            }

            Atualizar();
        }
    }
}
