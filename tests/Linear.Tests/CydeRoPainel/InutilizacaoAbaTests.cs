using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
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

        [Fact]
        public void ExportacaoSaltos_InutilizarSaltoSemMesGravaOFechamentoDoMesAnterior()
        {
            // The XML export passes no month: the month before today's is gone through (in January,
            // December of the year before) and its closing is written to the chosen folder.
            Apoio.Inicia();
            string pasta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cydero-9731-" + Guid.NewGuid().ToString("N"));
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    clsGeralPainel.MensagemAguarde(painel, "Aguarde, Exportando Inutilizações...", 1);
                    clsGeralPainel.InutilizarSalto(new EvneNex.Model.WSLacuna { nLojaNFCe = 9731, nCaixa = 1, iSerieNFCe = 1 }, false, pasta, false, Controle<DataGridView>(painel, "dtgSaltos"), painel);
                    Assert.True(Espera(() => clsGeralPainel.FecharAguarde, 60));
                    Assert.True(System.IO.File.Exists(System.IO.Path.Combine(pasta, "FechamentoSalto.xml")));
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }

        /// <summary>
        /// Answers each message box the screen opens with resposta and keeps its text in textos,
        /// until disposed.
        /// </summary>
        internal static IDisposable GuardaMensagens(List<string> textos, DialogResult resposta)
        {
            var mensagens = new System.Windows.Forms.Timer { Interval = 100 };
            mensagens.Tick += (s, e) =>
            {
                foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm" && f.Tag == null).ToList())
                {
                    f.Tag = textos;
                    textos.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(f));
                    f.DialogResult = resposta;
                }
            };
            mensagens.Start();
            return mensagens;
        }

        /// <summary>
        /// The tab's gaps of the store's August 2025 (NFC-e 3 and 4 of caixa 1) searched, both rows
        /// ticked and "Inutilizar Selecionados" clicked, the API answering resposta; returns the
        /// texts of the message boxes shown (each answered OK) once the window is usable again.
        /// </summary>
        private static List<string> InutilizarSelecionados(int loja, string resposta)
        {
            Apoio.Inicia();
            PainelTests.SemeiaSaltoDeAgosto(loja);
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values (@l, 'SP')", ("@l", loja.ToString()));
            var textos = new List<string>();
            using (GuardaMensagens(textos, DialogResult.OK))
            using (var api = new ApiLocal((caminho, corpo) => resposta))
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                using (new ContextoDaTela(painel))
                try
                {
                    var saltos = Controle<DataGridView>(painel, "dtgSaltos");
                    for (Control pagina = saltos; pagina.Parent != null; pagina = pagina.Parent)
                        if (pagina is TabPage aba) ((TabControl)aba.Parent).SelectedTab = aba;
                    Controle<ComboBox>(painel, "cboFilialLacunas").Text = loja.ToString();
                    Controle<DateTimePicker>(painel, "dtMes").Value = new DateTime(2025, 8, 1);
                    Chama(painel, "button9_Click", painel, EventArgs.Empty);
                    Assert.True(Espera(() => saltos.Rows.Count == 2));
                    foreach (DataGridViewRow linha in saltos.Rows) linha.Cells[0].Value = true;
                    Chama(painel, "btnInutTodos_Click", painel, EventArgs.Empty);
                    Assert.True(Espera(() => textos.Any(t => t.StartsWith("Todos os registros")) && painel.Controls.Cast<Control>().All(c => c.Enabled), 60));
                    return textos;
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }

        [Fact]
        public void AbaInutilizacao_InutilizarSelecionadosAnulaOsDoisSaltosSemErro()
        {
            // A gap has no rows in the month table: the caixa of its file names is the range's own.
            var textos = InutilizarSelecionados(963, "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000963\"}}}");
            Assert.Equal(new[] { "Todos os registros foram enviados para Inutilização. Os registros que não forem afetados deverão ser verificados manualmente!" }, textos);
        }

        [Fact]
        public void AbaInutilizacao_LojaSemCertificadoMostraAMensagemDaAPI()
        {
            var textos = InutilizarSelecionados(964, "{\"Xml\":\"Certificado Digital inválido!!! \",\"Response\":null}");
            Assert.Equal(2, textos.Count(t => t == "Ocorreu erro ao realizar a Inutilização.\r\nErro: Certificado Digital inválido!!! "));
            Assert.Equal(3, textos.Count);
        }
    }
}
