using System;
using System.Linq;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class MonitorMonitoramentoTests
    {
        [Fact]
        public void VendasComErro_ListaEReenvioDevolveAFila()
        {
            Inicia();
            Executa("delete from scanntech_venda_logs where loja = '915'");
            Executa("insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, msg_erro_venda) values ('150001', '2026-11-24', '002', '915', 2, 'Timeout JSON:{\"numero\":\"150001\"}')");

            try
            {
                using (RespondeMensagens(DialogResult.Yes))
                using (var tela = new MonitorMonitoramento())
                {
                    tela.Show();
                    Application.DoEvents();
                    var abas = Controle<TabControl>(tela, "tabScanntech");
                    abas.SelectedTab = abas.TabPages.Cast<TabPage>().Single(p => (string)p.Tag == "tabVendas");
                    Application.DoEvents();

                    var grid = Controle<DataGridView>(tela, "gridVendaErros");
                    var linha = grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[4].Value == "915");
                    Assert.Equal("150001", linha.Cells[1].Value);
                    grid.CurrentCell = linha.Cells[1];
                    Assert.Equal("Timeout ", Controle<TextBox>(tela, "txtVendaErroDescricaoServidor").Text);

                    linha.Cells[0].Value = true;
                    Controle<Button>(tela, "btnVendaErroReenviar").PerformClick();
                    Assert.Equal(0, Convert.ToInt32(Valor("select venda_transmitida from scanntech_venda_logs where loja = '915'")));
                    Assert.DoesNotContain(grid.Rows.Cast<DataGridViewRow>(), r => (string)r.Cells[4].Value == "915");
                }
            }
            finally
            {
                Executa("delete from scanntech_venda_logs where loja = '915'");
            }
        }
    }
}
