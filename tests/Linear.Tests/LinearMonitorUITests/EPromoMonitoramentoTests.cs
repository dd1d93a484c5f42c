using System;
using System.Linq;
using System.Windows.Forms;
using LinearMonitorUI;
using Xunit;
using static Linear.Tests.LinearMonitorUITests.Apoio;

namespace Linear.Tests.LinearMonitorUITests
{
    public class EPromoMonitoramentoTests
    {
        [Fact]
        public void ListaEnviosComErroETransmitirAgendaOProcessamento88()
        {
            Inicia();
            Processamentos();
            Executa("delete from epromo_logs where loja = 916");
            Executa("insert into epromo_logs (loja, caixa, cupom, data, cancelamento, url, json, entidade, verbo_http, codigo_retorno, mensagem_erro, possui_erro, data_requisicao, hora_requisicao) values (916, '003', '160001', '2026-11-25', 0, 'http://127.0.0.1/vendas', '{}', 'vendas', 'POST', 500, 'Falha no servidor', 1, '2026-11-25', '10:11:12')");
            Executa("update monitor_processamentos set data_proxima_execucao = '2030-01-01' where id_processamento = 88");

            using (RespondeMensagens(DialogResult.OK))
            using (var tela = new EPromoMonitoramento())
            {
                tela.Show();
                Application.DoEvents();
                var abas = Controle<TabControl>(tela, "tabControl1");
                abas.SelectedTab = abas.TabPages.Cast<TabPage>().Single(p => (string)p.Tag == "tabEnvioErros");
                Application.DoEvents();
                Controle<Button>(tela, "btnCarregar").PerformClick();
                var grid = Controle<DataGridView>(tela, "dtgErros");
                var linha = grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells["Loja"].Value == "916");
                Assert.Equal("160001", linha.Cells["Cupom"].Value);
                Assert.Equal("Falha no servidor", linha.Cells["MsgErro"].Value);

                abas.SelectedTab = abas.TabPages.Cast<TabPage>().Single(p => (string)p.Tag == "tabVisaoGeral");
                Application.DoEvents();
                Controle<Button>(tela, "btnVendas").PerformClick();
            }
            Assert.Equal(DateTime.Today, Convert.ToDateTime(Valor("select data_proxima_execucao from monitor_processamentos where id_processamento = 88")).Date);
        }
    }
}
