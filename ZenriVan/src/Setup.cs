/*
 * Registers the repositories and services of each integration in a SimpleInjector container and
 * builds one AutoMapper mapper, validated at startup. Registrar runs the whole sequence: it adds
 * all registrations, registers IMapper through CarregarMapper and resolves it once. That first
 * resolution caches the mapper in the static field.
 */
using AutoMapper;
using ZenriVan.Locales.pt_br;
using ZenriVan.Services;
using ZenriVan.Locales.geral;
using SimpleInjector;
using ZenriVan.Interfaces;
using ZenriVan.Repositories;
using ZenriVan.Models;
using ZenriVan.Exceptions;
using ZenriVan.Models.CresceVendas.V2;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Interfaces.NpsFrenteDeLoja;
using ZenriVan.Repositories.NpsFrenteDeLoja;
using ZenriVan.Services.NpsFrenteDeLoja;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Repositories.CresceVendas;
using ZenriVan.Services.CresceVendas.V2.Cadastros;
using ZenriVan.Services.CresceVendas.V2.Cargas;
using ZenriVan.Services.CresceVendas.V2.Transacoes;
using ZenriVan.Interfaces.SmartTEF;
using ZenriVan.Repositories.SmartTEF;
using ZenriVan.Services.SmartTEF;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Repositories.iDever;
using ZenriVan.Services.iDever.v1.Transacoes;
using ZenriVan.Services.iDever.v1.Cargas;

namespace ZenriVan
{
    public static class Setup
    {
        /// <summary>
        /// Static, so the first mapper built is reused by every later call and container, with its
        /// profiles bound to the container it was first built with.
        /// </summary>
        static IMapper _mapper { get; set; }

        public static void Registrar(Container container)
        {
            container.Register<IMensagensErros, MensagensErros>();
            container.Register<IItemCupomRepository, ItemCupomRepository>();
            container.Register<IPagamentoRepository, PagamentoRepository>();
            container.Register<ICupomRepository, CupomRepository>();
            RegistarIntegracoes(ref container);

            // Registering with a delegate gives the transient lifestyle by default, but the
            // delegate returns the cached instance, so every resolution yields the same mapper.
            container.Register(() => CarregarMapper(container));

            // In SimpleInjector, resolving from the container locks it, so every registration must
            // happen above this line; later Register calls throw InvalidOperationException. This
            // call also builds and validates the mapper, so a broken profile fails here.
            _mapper = container.GetInstance<IMapper>();
        }

        public static IMapper CarregarMapper(Container container)
        {
            if (_mapper == null)
                _mapper = CarregaConfiguracaoMapper(container).CreateMapper();

            return _mapper;
        }

        private static MapperConfiguration CarregaConfiguracaoMapper(Container container)
        {
            var configuracao = new MapperConfiguration(cfg =>
            {
                // Lets AutoMapper create the resolvers and converters named in profiles through
                // the container; the CresceVendas profile also receives the container directly.
                cfg.ConstructServicesUsing(container.GetInstance);
                cfg.AddProfile(new CupomCresceVendasProfile(container));
                cfg.AddProfile<CupomMercaFacilProfile>();
                cfg.AddProfile<DecontosLojaProfile>();
                cfg.AddProfile<CupomIdeverProfile>();
            });

            // Throws when a destination member has no mapping, so configuration errors surface
            // when the mapper is first built rather than at map time.
            configuracao.AssertConfigurationIsValid();

            return configuracao;
        }

        /// <summary>
        /// Registrar integrações aqui
        /// </summary>
        /// <param name="container"></param>
        public static void RegistarIntegracoes(ref Container container)
        {
            container.Register<IFilaRepository<BaseCupom>, FilaRepository<BaseCupom>>();
            container.Register<IFilaRepository<FilaCancelamento>, FilaRepository<FilaCancelamento>>();
            container.Register<ICuponsCanceladosRepository, CuponsCanceladosRepository>();
            container.Register<ICuponsCanceladosService, CuponsCanceladosService>();

            RegistrarIntegracaoCresceVendas(ref container);
            RegistrarIntegracaoIdever(ref container);
            RegistrarIntegracaoMercafacil(ref container);
            RegistrarIntegracaoSmartTef(ref container);
            RegistrarNpsFrenteDeLoja(ref container);
        }

        private static void RegistrarIntegracaoCresceVendas(ref Container container)
        {
            // CuponsCanceladosService also depends on IIntegracaoRepository. SimpleInjector
            // rejects a second registration of the same service, so it must stay registered only
            // once.
            container.Register<IIntegracaoRepository, IntegracaoRepository>();
            container.Register<ICresceVendasTransacoesRepository, CresceVendasTransacoesRepository>();
            container.Register<ICadastroUsuarioService, CadastroUsuarioService>();
            container.Register<ICresceVendasExportacaoCupomService, CuponsDiarioService>();
            // Fully qualified because the CresceVendas and iDever TransacoesService namespaces are
            // both imported, which makes the short name ambiguous.
            container.Register<ICresceVendasTransacoesService, ZenriVan.Services.CresceVendas.V2.Transacoes.TransacoesService>();
            container.Register<IConclusaoVendaService, ConclusaoVendaService>();
            container.Register<IConclusaoVendaRepository, ConclusaoVendaRepository>();
        }

        /// <summary>
        /// Registrar SmartTEF aqui
        /// </summary>
        /// <param name="container"></param>
        private static void RegistrarIntegracaoSmartTef(ref Container container)
        {
            container.Register<ISmartTefRepository, SmartTefRepository>();
            container.Register<ISmartTefService, SmartTefService>();
        }

        /// <summary>
        /// Registrar iDever aqui
        /// </summary>
        /// <param name="container"></param>
        private static void RegistrarIntegracaoIdever(ref Container container)
        {
            container.Register<IIDeverTransacoesRepository, iDeverTransacoesRepository>();
            container.Register<IIDeverTransacoesService, ZenriVan.Services.iDever.v1.Transacoes.TransacoesService>();
            container.Register<IExportacaoCupomIdeverService, CuponsService>();
        }

        private static void RegistrarNpsFrenteDeLoja(ref Container container)
        {
            container.Register<INpsFrenteDeLojaRepository, NpsFrenteDeLojaRepository>();
            container.Register<INpsFrenteDeLojaService, NpsFrenteDeLojaService>();
        }

        /// <summary>
        /// Registrar Mercafácil aqui
        /// </summary>
        /// <param name="container"></param>
        private static void RegistrarIntegracaoMercafacil(ref Container container)
        {

        }
    }
}
