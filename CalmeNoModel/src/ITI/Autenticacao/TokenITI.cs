using System.Collections.Generic;
using CalmeNo.Enums;
using CalmeNo.Extensions;
using CalmeNo.Interfaces;
using CalmeNo.Model.Shipay.Autenticacao;
using GalvaLia.Data.Data.DataBasePDV;

namespace CalmeNo.Model.ITI.Autenticacao
{
    /// <summary>
    /// Bearer token of the ITI calls: an OAuth client-credentials form post of the ITI
    /// integration's client id and secret to {base_url}oauth/token, asked anew on each Recuperar.
    /// </summary>
    public class TokenITI : IToken
    {
        public string Chave { get; private set; }

        public bool Recuperar()
        {
            var integracao = new Model.Integracao(Pagamento.ITI);
            var dados = new Dictionary<string, string>
            {
                { "grant_type", "client_credentials" },
                { "client_id", integracao.ClientId },
                { "client_secret", integracao.ClientSecret }
            };

            var response = new Http(this).Post(integracao.BaseUrl.CombineUrl("oauth/token"), dados, false, "", true);
            response.EnsureSuccessStatusCode();

            Chave = DBHelper.DeserializeJSon<TokenResponse>(response.Content.ReadAsStringAsync().Result).AccessToken;
            return true;
        }
    }
}
