/*
 * Builds the SimpleInjector container lazily: reading ServiceContainer with no stored container
 * calls RegistrarContainer, which creates one and passes it to ConfigurarContainer. That method
 * sets the options, registers the logger and the ZenriVan setup, then stores the container in the
 * static field so later reads reuse it.
 */
using RenveLio.Logging;
using SimpleInjector;
using EvneNex.DB;

namespace MideZo
{
    internal class GerenciadorServicos
    {
        private static Container _container;

        public static Container ServiceContainer {
            get
            {
                if (_container == null)
                {
                    return RegistrarContainer();
                }

                return _container;
            }
            private set
            {
                _container = value;

            }
        }

        public static Container RegistrarContainer()
        {
            var container = new Container();
            ConfigurarContainer(container);
            
            return container;
        }

        

        public static void ConfigurarContainer(Container container)
        {
            // With auto-verification off and unregistered concrete types resolved on demand,
            // classes without an explicit registration can still be resolved.
            container.Options.EnableAutoVerification = false;
            container.Options.ResolveUnregisteredConcreteTypes = true;
            
            container.Register<IGalnoNor>(() => new Logger(new GalnoNorConfiguration { CaminhoArquivo = EvneNex.Util.BuscarCaminhoLogsBase() + EvneNex.Util.EstruturaPastaLogs()}), Lifestyle.Transient);

            ZenriVan.Setup.Registrar(container);

            ServiceContainer = container;
        }

        
    }
}
