/*
 * Keeps one access and refresh token pair per branch and register, stores it encrypted in a local
 * table, and renews it over HTTP. The constructor looks up the register's client id, builds the
 * integration and HTTP helpers, then Carregar loads an unexpired row or fetches a new pair.
 * Recuperar is the entry point: with no tokens it fetches a new pair, and once the expiry has
 * passed it refreshes, falling back to a new pair if the refresh throws. Both fetch paths set the
 * expiry to now plus the minutes held in a configuration table, then write the row back through
 * Atualizar.
 */
using CalmeNo.Criptografia;
using CalmeNo.Enums;
using CalmeNo.Exceptions.Shipay;
using CalmeNo.Extensions;
using CalmeNo.Interfaces;
using RenveLio.Logging;
using CalmeNo.Logging.Shipay;
using CalmeNo.Model.Shipay.Autenticacao;
using GalvaLia.Data;
using GalvaLia.Data.Data.DataBasePDV;
using GalvaLia.Data.Model;
using Newtonsoft.Json;
using Serilog;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Net;
using System.Net.Http;

namespace CalmeNo.Model.Shipay.Autenticacao
{
    class TokenShipayAuth : IToken
    {
        #region Propriedades
        private readonly Integracao _integracao;
        private readonly Http _http;
        private readonly String _clientId;
        private readonly TokenBuilder _tkBuilder;
        #endregion

        #region Construtor
        public TokenShipayAuth(TokenBuilder tokenBuilder)
        {
            _tkBuilder = tokenBuilder;
            // Per-register id looked up by register and branch; GerarNovos sends it as client_id.
            _clientId = CadECF.BuscarClientID(tokenBuilder.Caixa, tokenBuilder.Filial);
            _integracao = new Integracao(Pagamento.SHIPAY, tokenBuilder.Filial);
            // Created before Carregar runs, because Carregar can reach GerarNovos, which posts
            // through _http.
            _http = new Http(this);
            Carregar();
        }
        #endregion

        #region Métodos Públicos
        /// <summary>
        /// Only the access token is public; the refresh token and expiry stay internal to the
        /// renewal logic.
        /// </summary>
        public String Chave { get; private set; }
        private String ChaveRefresh { get; set; }
        private DateTime DataHoraFimValidade { get; set; }

        private bool _criadaShipay_auth_tokens { get; set; } = false;
        /// <summary>
        /// Creates the table at most once per instance and returns its name. Every query gets the
        /// table name from this call, so the table exists before it is first read. The (caixa,
        /// loja) key allows one row per register.
        /// </summary>
        public String TabelaShipay_auth_tokens()
        {
            if (!_criadaShipay_auth_tokens)
            {
                BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS `shipay_auth_tokens` ( " +
                "`loja` INT(11) NOT NULL, " +
                "`caixa` VARCHAR(5) NOT NULL, " +
                "`acess_token` MEDIUMTEXT NULL, " +
                "`refresh_token` MEDIUMTEXT NULL, " +
                "`expiration_date` DATETIME NULL DEFAULT NULL, " +
                "PRIMARY KEY (`caixa`, `loja`)" +
                ")", true);

                _criadaShipay_auth_tokens = true;
            }

            return "shipay_auth_tokens";
        }
        #endregion

        #region Métodos Privados
        /// <summary>
        /// Doubles single quotes so the value can sit in a quoted SQL literal, turning O'K into
        /// O''K. Null stays null and formats as empty text.
        /// </summary>
        private static String EscaparSql(String valor)
        {
            return valor?.Replace("'", "''");
        }

        private void Carregar()
        {
            try
            {
                using (DBHelper.ConexaoBD(DBHelper.Cfe))
                {
                    // Branch number and escaped register id select the row, and only a row that
                    // passes the expiration test is read.
                    DataTable dt = BaseModel.ExecutaQueryDTCfe(string.Format("select * from {0} where loja = {1} and caixa = '{2}' and expiration_date > curdate() limit 1", TabelaShipay_auth_tokens(), _tkBuilder.Filial, EscaparSql(_tkBuilder.Caixa)));

                    // With no usable row, a new pair is fetched and saved before the constructor
                    // returns.
                    if (dt.Rows.Count > 0)
                    {
                        foreach (DataRow row in dt.Rows)
                        {
                            // Stored values are encrypted. The stored expiry is kept so Recuperar
                            // can tell when to refresh.
                            Chave = CriptografiaHelper.Descriptografar(row["acess_token"].ToString());
                            ChaveRefresh = CriptografiaHelper.Descriptografar(row["refresh_token"].ToString());
                            DataHoraFimValidade = (DateTime)row["expiration_date"];
                        }
                    }
                    else
                    {
                        GerarNovos();
                    }
                }
            }
            catch (Exception e)
            {
                // Logged, then rethrown, so a load failure makes the constructor throw.
                Logger<ShipayDatabaseLogger>.LogError(e, $"Ocorreu um erro inesperado ao carregar shipay_auth_tokens", true);
                throw;
            }
        }
        private void Atualizar()
        {
            try
            {
                // Replace into on the (caixa, loja) key overwrites the register's row. Tokens are
                // encrypted before being escaped, and the expiry is written as yyyy-MM-dd
                // HH:mm:ss.
                BaseModel.ExecutaQueryCfe("replace into " + TabelaShipay_auth_tokens() + " (loja,caixa,acess_token,refresh_token,expiration_date) " +
                    String.Format("values({0},'{1}','{2}','{3}','{4}')", _tkBuilder.Filial, EscaparSql(_tkBuilder.Caixa), EscaparSql(CriptografiaHelper.Criptografar(Chave)), EscaparSql(CriptografiaHelper.Criptografar(ChaveRefresh)), DataHoraFimValidade.ToString("yyyy-MM-dd HH:mm:ss")), false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool Recuperar()
        {
            // A missing token of either kind forces full generation instead of a refresh.
            if (string.IsNullOrEmpty(Chave) || string.IsNullOrEmpty(ChaveRefresh))
            {
                GerarNovos();
            }
            else if (DateTime.Now >= DataHoraFimValidade)
            {
                // Any refresh failure, including the unauthorized exception, falls back to a new
                // pair. An exception from GerarNovos itself propagates to the caller.
                try
                {
                    Refresh();
                }
                catch
                {
                    GerarNovos();
                }
            }

            // Returns true whenever no exception escapes, including when the tokens were still
            // valid and nothing was done.
            return true;
        }

        /// <summary>
        /// Renews the pair by sending the refresh token as a bearer header, with no body.
        /// </summary>
        private void Refresh()
        {
            // Reloads the integration data first so BaseUrl reflects the current settings.
            _integracao.RecarregarDados();

            Dictionary<String, String> header = new Dictionary<String, String>();
            header.Add("authorization", "Bearer " + ChaveRefresh);

            var response = _http.Post(_integracao.BaseUrl.CombineUrl(EndPoints.REFRESH_TOKEN), header, false);

            // A 401 becomes PDVNaoAutenticadoException. Any other non-success status throws from
            // EnsureSuccessStatusCode.
            if (response.StatusCode == HttpStatusCode.Unauthorized)
                throw new PDVNaoAutenticadoException();

            response.EnsureSuccessStatusCode();

            TokenResponse tokens = DBHelper.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokens.AccessToken;
            ChaveRefresh = tokens.RefreshToken;

            //variavel com o tempo de expiração
            String sQuery = $"select timeot_refresh_minutos from shipay_configuracoes where id = 1";
            using (SQLiteConnection conn = DBHelper.ConexaoBD(DBHelper.Cfe))
            using (SQLiteCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = sQuery;
                // The minute count in row 1 sets the new expiry. With the seeded 200, a refresh at
                // 10:00 expires at 13:20.
                Int32 TEMPO_EXPIRACAO_REFRESH = (Int32)cmd.ExecuteScalar();
                DataHoraFimValidade = DateTime.Now.AddMinutes(TEMPO_EXPIRACAO_REFRESH);
            }

            // The refreshed pair is saved so the next Carregar can reuse it.
            Atualizar();
        }

        private bool _criadaShipay_configuracoes { get; set; } = false;
        /// <summary>
        /// Creates the configuration table once per instance. INSERT OR IGNORE seeds row 1 with 200
        /// minutes and keeps any value already there.
        /// </summary>
        public String TabelaShipay_configuracoes()
        {
            if (!_criadaShipay_configuracoes)
            {
                BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS `shipay_configuracoes` ( " +
                "`id` INT(11) NOT NULL, " +
                "`timeot_refresh_minutos` INT(11) NOT NULL, " +
                "PRIMARY KEY (`id`));", true);

                BaseModel.ExecutaQueryCfe("INSERT OR IGNORE INTO `shipay_configuracoes` (`id`, `timeot_refresh_minutos`)" +
                    "  VALUES(1, 200)", true);

                _criadaShipay_configuracoes = true;
            }

            return "shipay_configuracoes";
        }

        /// <summary>
        /// Fetches a new pair from the terminal auth endpoint using the integration credentials
        /// plus the register's client id.
        /// </summary>
        private void GerarNovos()
        {
            _integracao.RecarregarDados();

            AuthenticationKeys keys = new AuthenticationKeys
            {
                AcessKey = _integracao.ClientId,
                ClientId = _clientId,
                SecretKey = _integracao.ClientSecret
            };

            // No headers are sent; the credentials travel only in the JSON body.
            var response = _http.Post(_integracao.BaseUrl.CombineUrl(EndPoints.PDVAUTH), null, false, jsondata: JsonConvert.SerializeObject(keys));

            if (response.StatusCode == HttpStatusCode.Unauthorized)
                throw new PDVNaoAutenticadoException();

            response.EnsureSuccessStatusCode();

            TokenResponse tokens = DBHelper.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokens.AccessToken;
            ChaveRefresh = tokens.RefreshToken;

            //variavel com o tempo de expiração
            String sQuery = $"select timeot_refresh_minutos from " + TabelaShipay_configuracoes() + " where id = 1";
            using (SQLiteConnection conn = DBHelper.ConexaoBD(DBHelper.Cfe))
            using (SQLiteCommand cmd = conn.CreateCommand())
            {
                cmd.CommandText = sQuery;
                Int32 TEMPO_EXPIRACAO_REFRESH = (Int32)cmd.ExecuteScalar();
                // New expiry is now plus the configured minutes, replacing any loaded value.
                DataHoraFimValidade = DateTime.Now.AddMinutes(TEMPO_EXPIRACAO_REFRESH);
            }

            // The new pair overwrites the register's stored row.
            Atualizar();
        }
        #endregion
    }
}
