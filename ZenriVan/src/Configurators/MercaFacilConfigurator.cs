/*
 * Configures the Mercafacil version 2.2 integration, which needs only a token credential and sends
 * it in the Authorization header. Its coupon export is the only one here with a list route, used
 * alongside the single-coupon routes.
 */
using ZenriVan.Enums;
using ZenriVan.Models;
using ZenriVan.Models.Mercafacil;
using System.Net.Http;

namespace ZenriVan.Configurators
{
    public class MercaFacilV2Configurator : BaseConfigurator<IntegracaoTokenCredentials>
    {
        public override BaseExportacaoCupomConfigurator ExportacaoCupomConfigurator => new MercaFacilExportacaoCupomConfigurator();

        public override TipoIntegracao TipoIntegracao => TipoIntegracao.MERCAFACIL;

        /// <summary>
        /// The Mercafacil exporter factories accept versions whose text is "2.2" or "2.0".
        /// </summary>
        public override double Versao => 2.2;

        public override string DefaultUrl => "https://pdv.mercaconnect.com";

        public override System.Action<HttpClient, Integracao<IntegracaoTokenCredentials>> AuthorizationAction =>
            (client, integracao) => client.DefaultRequestHeaders.Add("Authorization", integracao.Credentials.Token);
    }

    public class MercaFacilExportacaoCupomConfigurator : BaseExportacaoCupomConfigurator
    {
        public override global::AutoMapper.Profile CupomProfile => new CupomMercaFacilProfile();
        public override string SyncRoute => "api/v2/coupons";
        public override string AsyncRoute => "api/v2/coupons";
        /// <summary>
        /// Batch endpoint next to the single-coupon route above.
        /// </summary>
        public override string AsyncListRoute => "api/v2/coupons-list";
        public override int IdProcessamentoPendentes => 91;
    }
}
