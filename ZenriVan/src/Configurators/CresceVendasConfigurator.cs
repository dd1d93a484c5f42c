/*
 * Configures the CresceVendas version 2 integration. It uses token plus client-id credentials and
 * a fixed base URL, and authorizes with two custom headers instead of an Authorization header. Its
 * coupon export uses one route for both sync and async sending and has no list route.
 */
using ZenriVan.Enums;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using System.Net.Http;

namespace ZenriVan.Configurators
{
    public class CresceVendasV2Configurator : BaseConfigurator<IntegracaoTokenClientIdCredentials>
    {
        /// <summary>
        /// Expression-bodied, so every read builds a new exporter configurator instance.
        /// </summary>
        public override BaseExportacaoCupomConfigurator ExportacaoCupomConfigurator => new CresceVendasExportacaoCupomConfigurator();

        public override TipoIntegracao TipoIntegracao => TipoIntegracao.CRESCEVENDAS;

        public override double Versao => 2;

        public override string DefaultUrl => "https://www.apicrescevendas.com";

        public override System.Action<HttpClient, Integracao<IntegracaoTokenClientIdCredentials>> AuthorizationAction =>
            (client, integracao) =>
            {
                // ClientId goes into the e-mail header and Token into the token header. Both are
                // added to DefaultRequestHeaders, so they ride on every later request made with
                // this client.
                client.DefaultRequestHeaders.Add("X-AdminUser-Email", integracao.Credentials.ClientId);
                client.DefaultRequestHeaders.Add("X-AdminUser-Token", integracao.Credentials.Token);
            };
    }

    public class CresceVendasExportacaoCupomConfigurator : BaseExportacaoCupomConfigurator
    {
        public override global::AutoMapper.Profile CupomProfile => new CupomCresceVendasProfile();
        public override string SyncRoute => "admin/api/v2/shops/overall";
        public override string AsyncRoute => "admin/api/v2/shops/overall";
        /// <summary>
        /// No list route is defined here, so readers of this property get null.
        /// </summary>
        public override string AsyncListRoute => null;
        public override int IdProcessamentoPendentes => 110;
    }
}
