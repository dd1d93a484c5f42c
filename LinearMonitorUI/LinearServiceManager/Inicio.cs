using System;
using System.Windows.Forms;
using LinearMonitorUI;

namespace LinearServiceManager
{
    /// <summary>
    /// Início do gerenciador do Linear Monitor. Sem argumentos abre a configuração dos
    /// processamentos; cada tela de monitoramento abre pelo seu argumento.
    /// </summary>
    internal static class Inicio
    {
        [STAThread]
        private static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            string tela = args.Length > 0 ? args[0].ToLowerInvariant() : "";

            // A configuração carrega o VelriVel.ini ela mesma; as telas de monitoramento o
            // recebem daqui.
            if (tela != "" && !EvneNex.DB.DBHelper.CarregaConfiguracoes())
                return;

            switch (tela)
            {
                case "--scanntech":
                    Application.Run(new PainelScanntech());
                    break;
                case "--scanntechvendaserro":
                    Application.Run(new PainelScanntech_VendasErro());
                    break;
                case "--monitorscanntech":
                    Application.Run(new MonitorMonitoramento());
                    break;
                case "--epromo":
                    Application.Run(new EPromoMonitoramento());
                    break;
                default:
                    Application.Run(new ConfiguradorProcessamentos());
                    break;
            }
        }
    }
}
