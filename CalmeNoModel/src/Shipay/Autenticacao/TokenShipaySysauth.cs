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
    /// terminals, with no expiry tracked.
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
        /// Fetches only when a token is missing, and reuses a stored pair regardless of its age.
        /// Always returns true.
        /// </summary>
        public bool Recuperar()
        {
            if (string.IsNullOrEmpty(Chave) || string.IsNullOrEmpty(ChaveRefresh))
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

            Atualizar();
        }
        #endregion
    }
}
