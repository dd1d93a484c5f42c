/*
 * Base for iDever services: it passes the IDEVER integration type, the "1" argument and an
 * HttpClient callback that does nothing to BaseService. Its helpers append the ClientId and Token
 * as appid and appsecret, starting a new query with "?" or extending an existing query with "&".
 */
using System.Net.Http;
using ZenriVan.Interfaces;
using ZenriVan.Models;

namespace ZenriVan.Services.iDever.v1
{
    public abstract class BaseiDeverService : BaseService<IntegracaoTokenClientIdCredentials>
    {
        public BaseiDeverService(IIntegracaoRepository integracaoRepository)
            : base(
                Enums.TipoIntegracao.IDEVER,integracaoRepository, "1", (HttpClient headers, Integracao<IntegracaoTokenClientIdCredentials> integracao) =>
                {
                })
        {
           
        }

        protected string PrepararEndpointTokens(string endpoint, Integracao<IntegracaoTokenClientIdCredentials> integracao)
        {
            return $"{endpoint}?appid={integracao.Credentials.ClientId}&appsecret={integracao.Credentials.Token}";
        }

        protected string PrepararEndpointExtra(string endpoint, Integracao<IntegracaoTokenClientIdCredentials> integracao)
        {
            return $"{endpoint}&appid={integracao.Credentials.ClientId}&appsecret={integracao.Credentials.Token}";
        }

    }
}
