using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class FechamentosDiariosTests
    {
        [Fact]
        public void FechamentoSelecionado_ListaSuasVendasComErro_EmMaquinaComDataMesDia()
        {
            Inicia();
            // Without a Scanntech setting the closings listed are those dated after now; a day past
            // the 12th cannot be read month first.
            var data = DateTime.Today.AddDays(1);
            while (data.Day <= 12) data = data.AddDays(1);
            Executa("delete from scanntech_venda_logs where loja = '916'");
            Executa("insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, msg_erro_venda) values ('160001', @d, '003', '916', 2, 'Timeout JSON:{}')", ("@d", data));
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            try
            {
                using (var tela = new MonitorMonitoramento())
                {
                    tela.Show();
                    Application.DoEvents();
                    var abas = Controle<TabControl>(tela, "tabScanntech");
                    abas.SelectedTab = abas.TabPages.Cast<TabPage>().Single(p => (string)p.Tag == "tabFechamentoDiario");
                    Application.DoEvents();

                    var fechamentos = Controle<DataGridView>(tela, "gridFechamentoDiarioErro");
                    fechamentos.CurrentCell = fechamentos.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[3].Value == "916").Cells[1];
                    Assert.Contains(Controle<DataGridView>(tela, "gridVendasErroFechamentoDiario").Rows.Cast<DataGridViewRow>(), r => (string)r.Cells[1].Value == "160001");
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("pt-BR");
                Executa("delete from scanntech_venda_logs where loja = '916'");
            }
        }

        [Fact]
        public void ReenvioDeVendaDoFechamento_RecarregaSoAsVendasComErroDoFechamento()
        {
            Inicia();
            Executa("delete from scanntech_venda_logs where loja = '917'");
            Executa("insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, msg_erro_venda) values ('170001', @d, '001', '917', 2, 'Timeout JSON:{}'), ('170002', @d, '002', '917', 2, 'Timeout JSON:{}')", ("@d", DateTime.Today.AddDays(1)));
            try
            {
                using (RespondeMensagens(DialogResult.Yes))
                using (var tela = new MonitorMonitoramento())
                {
                    tela.Show();
                    Application.DoEvents();
                    var abas = Controle<TabControl>(tela, "tabScanntech");
                    abas.SelectedTab = abas.TabPages.Cast<TabPage>().Single(p => (string)p.Tag == "tabFechamentoDiario");
                    Application.DoEvents();

                    var fechamentos = Controle<DataGridView>(tela, "gridFechamentoDiarioErro");
                    fechamentos.CurrentCell = fechamentos.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[3].Value == "917" && (string)r.Cells[2].Value == "001").Cells[1];
                    var vendas = Controle<DataGridView>(tela, "gridVendasErroFechamentoDiario");
                    vendas.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[1].Value == "170001").Cells[0].Value = true;
                    Controle<Button>(tela, "btnVendaErroReenviarFechamento").PerformClick();
                    Assert.DoesNotContain(vendas.Rows.Cast<DataGridViewRow>(), r => (string)r.Cells[1].Value == "170002");
                }
            }
            finally
            {
                Executa("delete from scanntech_venda_logs where loja = '917'");
            }
        }
    }
}