using System.Diagnostics;
using System.Linq;
using System.ServiceProcess;
using EvneNex.DB;
using MideZo.Core.Model;

namespace LinearServiceManager
{
    /// <summary>
    /// Gerenciador do serviço do Linear Monitor: instala, habilita e consulta o serviço do Windows
    /// cujo nome vem de DBHelper.RecuperaNomeServicoMonitor. As telas (ConfiguradorProcessamentos)
    /// chamam estes membros; o programa LinearServiceManager.exe os usa pela linha de comando.
    /// </summary>
    public static class Program
    {
        /// <summary>
        /// Indica se o serviço do Linear Monitor está registrado na máquina.
        /// </summary>
        public static bool ServicoInstalado()
        {
            return ServiceController.GetServices().Any(s => s.ServiceName == DBHelper.RecuperaNomeServicoMonitor());
        }

        /// <summary>
        /// Indica se o serviço do Linear Monitor está instalado e em execução.
        /// </summary>
        public static bool EmExecucao()
        {
            if (!ServicoInstalado())
                return false;

            using (ServiceController sc = new ServiceController(DBHelper.RecuperaNomeServicoMonitor()))
                return sc.Status == ServiceControllerStatus.Running;
        }

        /// <summary>
        /// Grava o servidor como habilitado (ou desabilitado) na configuração do monitor e, quando
        /// pedido, inicia o serviço e aguarda que ele entre em execução.
        /// </summary>
        public static void HabilitarServidor(bool desabilitar, bool iniciarServico)
        {
            new MonitorConfig(-1).HabilitarServidor(desabilitar);

            if (!iniciarServico)
                return;

            using (ServiceController sc = new ServiceController(DBHelper.RecuperaNomeServicoMonitor()))
            {
                if (sc.Status != ServiceControllerStatus.Running)
                {
                    sc.Start();
                    sc.WaitForStatus(ServiceControllerStatus.Running);
                }
            }
        }

        /// <summary>
        /// Executa o serviço com a opção informada ("--install" ou "--uninstall"), com a qual ele
        /// se registra ou se remove, e aguarda o término.
        /// </summary>
        public static void InstalarDesinstalarServico(string opcao, string executavelServico)
        {
            using (Process processo = Process.Start(executavelServico, opcao))
                processo.WaitForExit();
        }
    }
}
