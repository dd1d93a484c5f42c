/*
 * Obtains and caches a system-level Shipay token pair that, unlike TokenShipayAuth, is not tied to
 * a register and has no expiry. The constructor loads the encrypted pair from row id 1 of
 * shipay_sysauth_tokens. Recuperar posts the fixed access key and POS product id to "pdvsysauth"
 * only when a key is missing, and Atualizar writes the new pair back to that same row. The branch
 * number only selects the integration settings that supply the base URL.
 */
using CyviVia.Enums;
using CyviVia.Exceptions.Shipay;
using CyviVia.Extensions;
using CyviVia.Interfaces;
using System;
using System.Data;
using System.Net.Http;
using Newtonsoft.Json;
using EvneNex.Model;
using EvneNex.DB;
using CyviVia.Logging;
using CyviVia.Logging.Shipay;
using CyviVia.Criptografia;

namespace CyviVia.Model.Shipay.Autenticacao
{
    internal class TokenShipaySysauth : IToken
    {
        private readonly Integracao _integracao;
        private readonly Http _http;
        private const string ACESS_KEY = "<ACCESS_KEY>";
        private const string POS_PRODUCT_ID = "<POS_PRODUCT_ID>";
        public TokenShipaySysauth(int filial)
        {
            _integracao = new Integracao(Pagamento.SHIPAY, filial);
            _http = new Http(this);

            Carregar();
        }
        public string Chave { get; private set; }
        private string ChaveRefresh { get; set; }

        private void Carregar()
        {
            try
            {
                // Reads at most one row. When none exists, both keys stay null and the constructor
                // returns without authenticating, leaving that to Recuperar.
                foreach (DataRow item in BaseModel.ExecutaQueryDT("select * from shipay_sysauth_tokens where id = 1 limit 1").Rows)
                {

                    Chave = CriptografiaHelper.Descriptografar(item["acess_token"].ToString());
                    ChaveRefresh = CriptografiaHelper.Descriptografar(item["refresh_token"].ToString());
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
                
                // All branches share row id 1, so the last pair saved replaces the previous one.
                BaseModel.ExecutaQuery(
                    "replace into shipay_sysauth_tokens (id,acess_token,refresh_token) values(1,'" + CriptografiaHelper.Criptografar(Chave) + "','" + CriptografiaHelper.Criptografar(ChaveRefresh) + "')"
                    );
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Gera um novo token caso não haja um carregado
        /// </summary>
        public bool Recuperar()
        {
            // A stored pair is reused without any expiry check.
            if (string.IsNullOrEmpty(Chave) || string.IsNullOrEmpty(ChaveRefresh))
            {
                GerarNovos();
            }

            return true;
        }

        private void GerarNovos()
        {
            var sysAutentKeys = new SysAuthenticationKeys { AcessKey = ACESS_KEY, PosProductId = POS_PRODUCT_ID };
            _integracao.RecarregarDados();

            var response = _http.Post(_integracao.BaseUrl.CombineUrl("pdvsysauth"), null, false, JsonConvert.SerializeObject(sysAutentKeys),false);

            // There is no special 401 handling: any non-success status throws HttpRequestException
            // to the caller.
            response.EnsureSuccessStatusCode();
            var tokenRecebido = BaseModel.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result);

            Chave = tokenRecebido.AccessToken;
            ChaveRefresh = tokenRecebido.RefreshToken;

            Atualizar();
        }
    }
}
