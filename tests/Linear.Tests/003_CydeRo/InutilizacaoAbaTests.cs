using System;
using System.Linq;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using Linear.Tests.LinearMonitorUITests;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    public partial class MonitorTests
    {
        [Fact]
        public void AbaInutilizacao_BotaoDaLinhaPedeAInutilizacaoDoSalto()
        {
            // Store 957's August 2025 has NFC-e 1, 2, 5 and 6 of caixa 1: the search lists 3 and 4.
            Apoio.Inicia();
            PainelTests.SemeiaSaltoDeAgosto(957);
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values ('957', 'SP')");
            string resposta = "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000957\"}}}";
            using (var api = new ApiLocal((caminho, corpo) => resposta))
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                using (Apoio.RespondeMensagens(DialogResult.OK))
                try
                {
                    var saltos = Controle<DataGridView>(painel, "dtgSaltos");
                    for (Control pagina = saltos; pagina.Parent != null; pagina = pagina.Parent)
                        if (pagina is TabPage aba) ((TabControl)aba.Parent).SelectedTab = aba;
                    Application.DoEvents();
                    Controle<ComboBox>(painel, "cboFilialLacunas").Text = "957";
                    Controle<DateTimePicker>(painel, "dtMes").Value = new DateTime(2025, 8, 1);
                    Chama(painel, "button9_Click", painel, EventArgs.Empty);
                    Assert.True(Espera(() => saltos.Rows.Cast<DataGridViewRow>().Any(r => Convert.ToString(r.Cells["iniciolacuna"].Value) == "000000003")));
                    DataGridViewRow linha = saltos.Rows.Cast<DataGridViewRow>().Single(r => Convert.ToString(r.Cells["iniciolacuna"].Value) == "000000003");
                    Assert.Equal("Inutilizar", linha.Cells["btnInutFaixa"].Value);

                    Chama(painel, "dtgSaltos_CellContentClick", saltos, new DataGridViewCellEventArgs(saltos.Columns["btnInutFaixa"].Index, linha.Index));
                    // The month is gone through day by day under the wait message; when it ends the
                    // window is usable again and the gap was sent once (on the day of its NFC-e 2).
                    Assert.True(Espera(() => painel.Controls.Cast<Control>().All(c => c.Enabled), 60));
                    string pedido = Assert.Single(api.Pedidos.Where(p => p.StartsWith("/WsNFCe/Inutilizar")));
                    Assert.Contains("\"Loja\":957", pedido);
                    Assert.Contains("\"NumINI\":3", pedido);
                    Assert.Contains("\"NumFIM\":4", pedido);
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }
    }
}
