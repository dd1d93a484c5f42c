/*
 * Configures the iDever version 1 integration with token plus client-id credentials and a fixed
 * base URL. Its coupon export posts synchronously to "compra" and asynchronously to "cupons", and
 * it has no list route.
 */
using ZenriVan.Enums;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.Mercafacil;
using System.Net.Http;

namespace ZenriVan.Configurators
{
    public class iDeverV1Configurator : BaseConfigurator<IntegracaoTokenClientIdCredentials>
    {
        public override BaseExportacaoCupomConfigurator ExportacaoCupomConfigurator => new iDeverExportacaoCupomConfigurator();

        public override TipoIntegracao TipoIntegracao => TipoIntegracao.IDEVER;

        public override double Versao => 1;

        public override string DefaultUrl => "https://pdv.idever.com.br/api";

        /// <summary>
        /// The lambda body is empty, so this action adds no header to the client even though the
        /// credential type carries a token and client id.
        /// </summary>
        public override System.Action<HttpClient, Integracao<IntegracaoTokenClientIdCredentials>> AuthorizationAction => (client, integracao) => { };
    }

    public class iDeverExportacaoCupomConfigurator : BaseExportacaoCupomConfigurator
    {
        public override global::AutoMapper.Profile CupomProfile => new CupomIdeverProfile();
        /// <summary>
        /// Sync and async routes differ here, unlike the other configurators.
        /// </summary>
        public override string SyncRoute => "compra";
        public override string AsyncRoute => "cupons";
        public override string AsyncListRoute => null;
        public override int IdProcessamentoPendentes => 117;
    }
}
