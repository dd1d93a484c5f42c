using Microsoft.Win32;
using System.Linq;
using System.ServiceProcess;
using EvneNex.DB;
using MideZo.Core.Model;

namespace LinearServiceManager
{
    /// <summary>
    /// Gerenciador do serviço do Linear Monitor: instala, habilita e consulta o serviço do Windows
    /// cujo nome vem de DBHelper.RecuperaNomeServicoMonitor. A tela de configuração
    /// (ConfiguradorProcessamentos) chama estes membros.
    /// </summary>
    public static class Program
    {
        private const string ChaveServicos = @"SYSTEM\CurrentControlSet\Services\";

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
                    sc.WaitForStatus(ServiceControllerStatus.Running, System.TimeSpan.FromSeconds(30));
                }
            }
        }

        /// <summary>
        /// "--install" registra o executável informado como o serviço do Linear Monitor, de
        /// início automático e conta do sistema, na chave de serviços do registro; "--uninstall"
        /// remove o registro.
        /// </summary>
        public static void InstalarDesinstalarServico(string opcao, string executavelServico)
        {
            string nome = DBHelper.RecuperaNomeServicoMonitor();

            if (opcao == "--uninstall")
            {
                Registry.LocalMachine.DeleteSubKeyTree(ChaveServicos + nome, false);
                return;
            }

            using (RegistryKey chave = Registry.LocalMachine.CreateSubKey(ChaveServicos + nome))
            {
                chave.SetValue("DisplayName", nome);
                chave.SetValue("ImagePath", "\"" + executavelServico + "\"", RegistryValueKind.ExpandString);
                chave.SetValue("Start", 2);
                chave.SetValue("Type", 16);
                chave.SetValue("ObjectName", "LocalSystem");
            }
        }
    }
}
