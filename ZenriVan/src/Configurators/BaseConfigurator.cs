/*
 * Abstract contracts that each integration configurator fills in: an integration type and version,
 * a default base URL, and a callback that puts credentials on an HttpClient. A nested configurator
 * for coupon export supplies an AutoMapper profile, sync and async routes, an async list route and
 * a pending-processing id. The subclasses return these as fixed values.
 */
using AutoMapper;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.Mercafacil;
using System.Net.Http;

namespace ZenriVan.Configurators
{
    public abstract class BaseConfigurator<TCredentials> : IIntegracaoConfigurator where TCredentials : IIntegracaoCredentials, new()
    {
        public abstract TipoIntegracao TipoIntegracao { get; }
        public abstract double Versao { get; }
        public abstract string DefaultUrl { get; }
        /// <summary>
        /// Receives the HttpClient to be used and the stored integration, whose typed credentials
        /// it reads to set request headers.
        /// </summary>
        public abstract System.Action<HttpClient, Integracao<TCredentials>> AuthorizationAction { get; }

        public abstract BaseExportacaoCupomConfigurator ExportacaoCupomConfigurator { get; }
    }

    public abstract class BaseExportacaoCupomConfigurator
    {
        public abstract Profile CupomProfile { get; }
        public abstract int IdProcessamentoPendentes { get; }
        public abstract string SyncRoute { get; }
        public abstract string AsyncRoute { get; }

        /// <summary>
        /// Route for sending coupons as a list; a subclass may return null when no such route
        /// exists.
        /// </summary>
        public abstract string AsyncListRoute { get; }
    }
}
