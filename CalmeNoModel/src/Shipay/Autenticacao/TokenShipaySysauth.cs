using CalmeNo.Criptografia;
using CalmeNo.Enums;
using CalmeNo.Extensions;
using CalmeNo.Interfaces;
using GalvaLia.Data;
using GalvaLia.Data.Data.DataBasePDV;
using GalvaLia.Data.Model;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Net.Http;

namespace CalmeNo.Model.Shipay.Autenticacao
{
    /// <summary>
    /// Single system-level token pair kept in row id 1 of shipay_sysauth_tokens, shared across
    /// terminals. The row holds no expiry, so the time left is tracked in memory only.
    /// </summary>
    class TokenShipaySysauth : IToken
    {
        #region Propriedades
        private readonly Integracao _integracao;
        private readonly Http _http;

        private const String ACCESS_KEY = "YOUR_ACCESS_KEY";
        private const String POS_PRODUCT_ID = "YOUR_POS_PRODUCT_ID";
        #endregion

        #region Construtor
        public TokenShipaySysauth(Int32 filial)
        {
            _integracao = new Integracao(Pagamento.SHIPAY, filial);
            _http = new Http(this);
            Carregar();
        }
        #endregion

        #region Métodos Públicos
        public String Chave { get; private set; }
        private String ChaveRefresh { get; set; }
        private DateTime DataHoraFimValidade { get; set; }
        #endregion

        #region Métodos Privados
        private void Carregar()
        {
            try
            {
                // With no row both tokens stay null, so Recuperar requests new ones.
                foreach (DataRow row in BaseModel.ExecutaQueryDTCfe("select * from shipay_sysauth_tokens where id = 1 limit 1").Rows)
                {
                    Chave = CriptografiaHelper.Descriptografar(row["acess_token"].ToString());
                    ChaveRefresh = CriptografiaHelper.Descriptografar(row["refresh_token"].ToString());
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        private void Atualizar()
        {
            try
            {
                // Quotes in the encrypted text are doubled. Row 1 is always overwritten.
                BaseModel.ExecutaQueryCfe("replace into shipay_sysauth_tokens (id,acess_token,refresh_token) " +
                    "values(1" +
                    ",'" + CriptografiaHelper.Criptografar(Chave)?.Replace("'", "''") + "'" +
                    ",'" + CriptografiaHelper.Criptografar(ChaveRefresh)?.Replace("'", "''") + "')", false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fetches when a token is missing or its time is up. A pair loaded from the row is of
        /// unknown age, so it is replaced on the first call. Always returns true.
        /// </summary>
        public bool Recuperar()
        {
            if (string.IsNullOrEmpty(Chave) || string.IsNullOrEmpty(ChaveRefresh) || DateTime.Now >= DataHoraFimValidade)
            {
                GerarNovos();
            }

            return true;
        }

        private void GerarNovos()
        {
            SysAuthenticationKeys keys = new SysAuthenticationKeys
            {
                AcessKey = ACCESS_KEY,
                PosProductId = POS_PRODUCT_ID,
            };

            // Reloaded before BaseUrl is read for the request.
            _integracao.RecarregarDados();

            var response = _http.Post(_integracao.BaseUrl.CombineUrl(EndPoints.PDVSYSAUTH), null, false, jsondata: JsonConvert.SerializeObject(keys));

            // There is no separate 401 handling here, so any non-success status raises
            // HttpRequestException.
            response.EnsureSuccessStatusCode();

            TokenResponse tokens = DBHelper.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokens.AccessToken;
            ChaveRefresh = tokens.RefreshToken;

            // Same lifetime as the register's pair: shipay_configuracoes, set up with 200 minutes
            // as TokenShipayAuth does when it is missing.
            BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS `shipay_configuracoes` (`id` INT(11) NOT NULL, `timeot_refresh_minutos` INT(11) NOT NULL, PRIMARY KEY (`id`))", true);
            BaseModel.ExecutaQueryCfe("INSERT OR IGNORE INTO `shipay_configuracoes` (`id`, `timeot_refresh_minutos`) VALUES(1, 200)", true);
            foreach (DataRow row in BaseModel.ExecutaQueryDTCfe("select timeot_refresh_minutos from shipay_configuracoes where id = 1").Rows)
                DataHoraFimValidade = DateTime.Now.AddMinutes(Convert.ToInt32(row["timeot_refresh_minutos"]));

            Atualizar();
        }
        #endregion
    }
}
