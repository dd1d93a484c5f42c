using System;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class PainelScanntechTests
    {
        [Fact]
        public void TransmitirVendas_MarcaOProcessamento21ParaExecucaoImediata()
        {
            Inicia();
            Processamentos();
            Executa("update monitor_processamentos set execucao_imediata = 0 where id_processamento = 21");

            using (RespondeMensagens(DialogResult.OK))
            using (var tela = new PainelScanntech())
            {
                tela.Show();
                Application.DoEvents();
                Controle<Button>(tela, "btnTransmitirVendas").PerformClick();
            }
            Assert.Equal(1, Convert.ToInt32(Valor("select execucao_imediata from monitor_processamentos where id_processamento = 21")));
            Executa("update monitor_processamentos set execucao_imediata = 0 where id_processamento = 21");
        }
    }
}
