/*
 * OWIN startup class that WebApp.Start in Publicador runs. It checks the configuration and sets up
 * Web API routing and JSON. It then adds the request size limit, request logging and Web API to
 * the pipeline in that order. After that it sets up SimpleInjector dependency injection, Swagger
 * on development machines and a static file server.
 */
using Newtonsoft.Json.Serialization;
using Owin;
using SimpleInjector;
using SimpleInjector.Integration.WebApi;
using Swashbuckle.Application;
using System;
using System.Linq;
using System.Net.Http.Formatting;
using System.Web.Http;
using System.Windows.Forms;
using Microsoft.Owin.StaticFiles;
using DorveTo.Interfaces.SGRApi.Cargas;
using DorveTo.Interfaces.SGRApi.Pedidos;
using DorveTo.Interfaces.Vendas;
using DorveTo.Middleware;
using DorveTo.Model;
using DorveTo.Repositories.Vendas;
using DorveTo.Services.SGRApi.Pedidos;
using DorveTo.Services.Vendas;
using EvneNex;
using EvneNex.Data;
using GalnoNor.Models;
using RenveLio.Logging;
using DorveTo.Repositories.SGRApi;

namespace DorveTo
{
    public class Startup
    {
        public void Configuration(IAppBuilder app)
        {
            HttpConfiguration config = new HttpConfiguration();

            MonitorNFCe.VerificarConfiguracoes();

            // Middleware runs in registration order, so the size limit comes before request
            // logging, and logging wraps Web API. The dependency resolver and Swagger are set on
            // the same HttpConfiguration after UseWebApi.
            ManipularRequisicaoHttp(config);
            app.UseRequestSizeLimit();
            app.UseRequestLogging();
            app.UseWebApi(config);

            ConfigurarDI(config);
            ConfigurarSwagger(config);
            ConfigurarViews(app);
        }

        private void ConfigurarViews(IAppBuilder app)
        {
            var opcoes = new FileServerOptions
            {
                EnableDefaultFiles = false,
                DefaultFilesOptions = { DefaultFileNames = { "index.html" } },
                StaticFileOptions = { ContentTypeProvider = new CustomContentTypeProvider() }
            };

            // The file server is added to the pipeline after Web API.
            app.UseFileServer(opcoes);
        }

        public class CustomContentTypeProvider : Microsoft.Owin.StaticFiles.ContentTypes.FileExtensionContentTypeProvider
        {
            public CustomContentTypeProvider()
            {
                Mappings.Add(".json", "application/json");
            }
        }

        private void ConfigurarSwagger(HttpConfiguration config)
        {
            // Swagger is enabled only when the machine name contains "desenv", ignoring case. It
            // reads comments from DorveTo.XML, keeps the first of any conflicting actions and uses
            // full type names for schema ids.
            if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
            {
                config.EnableSwagger(c =>
                {
                    c.SingleApiVersion("v1", "Swagger DorveTo");
                    c.IncludeXmlComments($"DorveTo.XML");
                    c.ResolveConflictingActions(apiDescriptions => apiDescriptions.First());
                    c.UseFullTypeNameInSchemaIds();
                }).EnableSwaggerUi(x =>
                {
                    x.DisableValidator();
                });
            }
        }

        private void ConfigurarDI(HttpConfiguration config)
        {
            var container = ContainerGerenciador.NovoContainer();

            // With auto verification off and unregistered concrete types resolved on demand,
            // concrete classes need no explicit registration, and misconfiguration shows only when
            // a type is resolved.
            container.Options.EnableAutoVerification = false;
            container.Options.ResolveUnregisteredConcreteTypes = true;

            // A new logger is built on every resolve, writing under the base log path joined with
            // the log folder structure.
            container.Register<IGalnoNor>(() =>
            {
                return new Logger(new GalnoNorConfiguration
                {
                    CaminhoArquivo = Util.BuscarCaminhoLogsBase() + Util.EstruturaPastaLogs()
                });
            }, Lifestyle.Transient);

            // A single DatabaseManager is shared, while the repositories and services below use
            // SimpleInjector's default transient lifestyle.
            container.Register<IDatabaseManager, DatabaseManager>(Lifestyle.Singleton);

            container.Register<IVendasRepository, VendasRepository>();
            container.Register<IVendasService, VendasService>();
            container.Register<IPedidosSgrApiService, PedidosSgrApiService>();
            container.Register<IPedidosSgrApiRepository, PedidosSgrApiRepository>();
            container.Register<ICargasSgrApiRepository, CargasSgrApiRepository>();

            container.RegisterWebApiControllers(config);
            // Other modules add their registrations to the same container before it becomes the
            // Web API dependency resolver.
            LinearTransportador.SetupServices.Registrar(container);

            ZenriVan.Setup.Registrar(container);

            config.DependencyResolver = new SimpleInjectorWebApiDependencyResolver(container);
        }

        private void ManipularRequisicaoHttp(HttpConfiguration config)
        {
            // Controller discovery uses every assembly loaded in the app domain.
            config.Services.Replace(typeof(System.Web.Http.Dispatcher.IAssembliesResolver), new DynamicAssemblyResolver());
            config.MapHttpAttributeRoutes();

            // Order matters: api/Vendas/x matches DefaultApi first, with x bound as id. A path
            // with a format segment, such as api/Vendas/obterVendaNFCe/pdf, has too many segments
            // for DefaultApi and reaches DefaultApiWithAction.
            config.Routes.MapHttpRoute(
                name: "DefaultApi",
                routeTemplate: "api/{controller}/{id}",
                defaults: new { id = RouteParameter.Optional }
            );

            config.Routes.MapHttpRoute(
               name: "DefaultApiWithAction",
               routeTemplate: "api/{controller}/{action}/{formato}",
               defaults: new { formato = RouteParameter.Optional }
           );


            // JSON responses use camelCase property names; First throws if no JSON formatter is
            // registered.
            config.Formatters.OfType<JsonMediaTypeFormatter>().First().SerializerSettings.ContractResolver = new CamelCasePropertyNamesContractResolver();
        }

    }
}
