/*
 * Base class for the CresceVendas services. It passes the CRESCEVENDAS integration type, the
 * repository and the string "2" to the shared base. Its callback adds the admin e-mail (ClientId)
 * and token headers from the stored credentials to the client's default headers.
 */
using ZenriVan.Models;
using ZenriVan.Interfaces;
using Newtonsoft.Json;
using System.Net.Http;
using ZenriVan.Enums;

namespace ZenriVan.Services.CresceVendas.V2
{
    public abstract class BaseCresceVendasService : BaseService<IntegracaoTokenClientIdCredentials>
    {
        public BaseCresceVendasService(IIntegracaoRepository integracaoRepository)
            : base(TipoIntegracao.CRESCEVENDAS, integracaoRepository, "2", (headers, integracao) =>
            {
                headers.DefaultRequestHeaders.Add("X-AdminUser-Email", integracao.Credentials.ClientId);
                headers.DefaultRequestHeaders.Add("X-AdminUser-Token", integracao.Credentials.Token);
            })
        { 
        }
    }
}
