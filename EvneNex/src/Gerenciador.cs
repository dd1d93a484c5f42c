/*
 * Registers each interface-to-implementation pair of the application on the shared
 * ServiceInjector.Service container. ServiceInjector.InstanciaServicos creates that container
 * before calling RegistrarDependenciasEvneNex and calls Verify afterwards. Service must therefore
 * be non-null when this method runs, and every registration has to happen before the container is
 * verified or first resolved, because SimpleInjector locks it at that point.
 */
using SimpleInjector;
using EvneNex.ConcentradorNet.Controller;
using EvneNex.ConcentradorNet.Interface;
using EvneNex.Controller;
using EvneNex.Controller.ConcentradorNet;
using EvneNex.Data;
using EvneNex.Interface;
using EvneNex.Interface.ConcentradorNet;
using EvneNex.PrinterNet.Interface;
using EvneNex.Printer.Controller;
using System.ComponentModel.DataAnnotations;
using System.Windows.Forms;
using EvneNex.DB;
using MySql.Data.MySqlClient;


namespace EvneNex
{
    public class Gerenciador
    {
        public static void RegistrarDependenciasEvneNex()
        {
            ServiceInjector.Service.Register<IMapController, Map>(Lifestyle.Transient);
            ServiceInjector.Service.Register<IDBHelperController, DBHelperController>(Lifestyle.Transient);
            // This is the only singleton here, so one IFiltrosController instance is shared by
            // every resolution for the container's lifetime. The other nine services get a new
            // instance each time they are resolved.
            ServiceInjector.Service.Register<IFiltrosController, FiltrosController>(Lifestyle.Singleton);
            ServiceInjector.Service.Register<IDalController, DalController>(Lifestyle.Transient);

            // ConcentradorNet
            ServiceInjector.Service.Register<IFilaEtiquetaController, FilaEtiquetaController>(Lifestyle.Transient);
            ServiceInjector.Service.Register<IDistribuicaoCargaController, DistribuicaoCargaController>(Lifestyle.Transient);
            ServiceInjector.Service.Register<IUtilConcentradorController, UtilConcentradorController>(Lifestyle.Transient);

            // Printer
            ServiceInjector.Service.Register<IImpressaoRelatorioController, ImpressaoRelatorioController>(Lifestyle.Transient);

            // Integração de arquivos XML
            ServiceInjector.Service.Register<IIntegracaoArquivoController, IntegracaoArquivoController>(Lifestyle.Transient);
            ServiceInjector.Service.Register<IFuncoesMonitorController, FuncoesMonitorController>(Lifestyle.Transient);
        }
    }
}
