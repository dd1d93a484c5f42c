using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using EvneNex.Entities.Vendas;
using Linear.Tests.LinearMonitorUITests;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    public partial class MonitorTests
    {
        /// <summary>
        /// Utilitários › Importação Coletor of a shown panel, with store 970's receipts 301
        /// (50.00 in two lines, 5.50 off) and 302 (20.00) of till 4 on 05/08/2025 included by hand;
        /// each message box is answered with resposta and its text kept in textos.
        /// </summary>
        private static void ComDuasVendasIncluidas(DialogResult resposta, Action<FrmPainel, DataGridView, List<string>> passos)
        {
            Apoio.Inicia();
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values ('970', 'SP')");
            Apoio.Executa("replace into cadecf (filial, caixa, tipo) values (970, 4, 3)");
            Apoio.Executa("delete from wslinear_processamento where loja = 970");
            Apoio.Executa("drop table if exists log970venda0825");
            Apoio.Executa("create table log970venda0825 (tipo char(1), data date, caixa char(3), cupom char(6), total decimal(16,5), desconto decimal(16,5))");
            Apoio.Executa("insert into log970venda0825 values ('1', '2025-08-05', '004', '000301', 30, 5.5), ('1', '2025-08-05', '004', '000301', 20, 0), ('1', '2025-08-05', '004', '000302', 20, 0)");
            var textos = new List<string>();
            using (GuardaMensagens(textos, resposta))
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    var grid = Controle<DataGridView>(painel, "dgImportacaoColetor");
                    for (Control pagina = grid; pagina.Parent != null; pagina = pagina.Parent)
                        if (pagina is TabPage aba) ((TabControl)aba.Parent).SelectedTab = aba;
                    Assert.True(Espera(() => painel.Controls.Cast<Control>().All(c => c.Enabled)));
                    var filial = Controle<ComboBox>(painel, "cboDevolucaoFilial");
                    filial.SelectedIndex = filial.FindStringExact("970");
                    var caixa = Controle<ComboBox>(painel, "cboDevolucaoCaixa");
                    caixa.SelectedIndex = caixa.FindStringExact("4");
                    Controle<DateTimePicker>(painel, "dtDevolucaoData").Value = new DateTime(2025, 8, 5);
                    foreach (string rv in new[] { "301", "302" })
                    {
                        Controle<TextBox>(painel, "txtDevolucaoRV").Text = rv;
                        Chama(painel, "cmdDevolucaoIncluir_Click", painel, EventArgs.Empty);
                    }
                    Assert.True(Espera(() => grid.Rows.Count == 2), string.Join(" | ", textos));
                    passos(painel, grid, textos);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                    Apoio.Executa("drop table if exists log970venda0825");
                }
            }
        }

        [Fact]
        public void ImportacaoColetor_ExcluirTiraSoAVendaAindaMarcada()
        {
            ComDuasVendasIncluidas(DialogResult.Yes, (painel, grid, textos) =>
            {
                Assert.Equal(new[] { "44,50", "20,00" }, grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["devolucaoValorTotal"].Value));
                Assert.All(grid.Rows.Cast<DataGridViewRow>(), r => Assert.Equal(true, r.Cells["devolucaoSelecionado"].Value));

                // A click on the tick box of receipt 302 as the window delivers it: button down and up on
                // the focused grid.
                var celula = grid.GetCellDisplayRectangle(0, 1, false);
                grid.Focus();
                var ponto = (IntPtr)((celula.Y + celula.Height / 2) << 16 | (celula.X + celula.Width / 2));
                foreach (int mensagem in new[] { 0x201, 0x202 })
                    typeof(Control).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(grid, new object[] { Message.Create(grid.Handle, mensagem, (IntPtr)(mensagem == 0x201 ? 1 : 0), ponto) });
                Application.DoEvents();
                var excluir = Controle<Button>(painel, "btnDevolucaoExcluir");
                excluir.Focus();
                excluir.PerformClick();
                Assert.Contains("Será excluído 01 registro. Deseja realmente continuar a execução?", textos);
                Assert.Equal("000302", Assert.Single(grid.Rows.Cast<DataGridViewRow>()).Cells["devolucaoRV"].Value);
            });
        }

        [Fact]
        public void ImportacaoColetor_NovoProcessamentoLimpaELiberaATela()
        {
            ComDuasVendasIncluidas(DialogResult.Yes, (painel, grid, textos) =>
            {
                Chama(painel, "btnDevolucaoNovo_Click", painel, EventArgs.Empty);
                Assert.Empty(grid.Rows);
                Assert.True(Controle<GroupBox>(painel, "gbDevolucaoFiltros").Enabled);
                Assert.False(Controle<CheckBox>(painel, "chkDevolucaoAtu").Checked);
            });
        }

        [Fact]
        public void ImportacaoColetor_ExecutarEnviaTambemAVendaSemRV()
        {
            ComDuasVendasIncluidas(DialogResult.Yes, (painel, grid, textos) =>
            {
                // A sale read back from the coletor with RV 0 shows a blank RV.
                grid.Rows[1].Cells["devolucaoRV"].Value = "";
                using (var api = new ApiLocal((caminho, corpo) => "true"))
                try
                {
                    Apoio.Executa("insert into wslinear_configuracoes (base_url, habilitado, porta_liberada_no_firewall) values (@u, 1, 1)", ("@u", api.Url + "/"));
                    Chama(painel, "btnDevolucaoExecutar_Click", painel, EventArgs.Empty);
                    string pedido = api.Pedido("/api/importacaocoletor/inserirdados");
                    Assert.Contains("\"RV\":301", pedido);
                    Assert.Contains("\"RV\":0", pedido);
                }
                finally
                {
                    Apoio.Executa("delete from wslinear_configuracoes where base_url = @u", ("@u", api.Url + "/"));
                }
            });
        }

        [Fact]
        public void AvisoManutencoes_PendenteERejeitadaDoMesmoCodigoFicamEmLinhasSeparadas()
        {
            Apoio.Inicia();
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 8, 7));
            Apoio.Executa($"delete from {tabela} where loja = 813");
            foreach (var (numero, status) in new[] { (41L, 3), (42L, 5) })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-07", datamov = "2025-08-07", hora = "10:00:00", NomeArq = "NFCe813" + numero,
                    loja = 813, caixa = 2, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1, status_arq = status, WsCstat = 539,
                    ChaveNFe = "3525080000000000019165813" + numero.ToString("0000000000000000000")
                }.Gravar();
            try
            {
                var linhas = EvneNex.Model.BaseModel.ExecutaQueryDT(clsAvisoManutencoesNFCe.RetornaConsultaGrid(813, "2025", 8, "")).Rows.Cast<System.Data.DataRow>();
                Assert.Equal(new[] { "3:1", "5:1" }, linhas.Select(r => r["codtipo"] + ":" + r["qtde"]).OrderBy(t => t));
            }
            finally
            {
                Apoio.Executa($"delete from {tabela} where loja = 813");
            }
        }

        [Fact]
        public void AvisoManutencoes_DuploCliqueAbreODetalheDaLojaMesECodigo()
        {
            Apoio.Inicia();
            Apoio.Executa("insert ignore into empresa (emp_codigo, emp_uf) values ('906', 'SP')");
            var dia = new DateTime(2025, 8, 7);
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(dia);
            Apoio.Executa($"delete from {tabela} where loja = 906");
            foreach (long numero in new long[] { 31, 32 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-07", datamov = "2025-08-07", hora = "10:00:00",
                    NomeArq = "NFCe906" + numero, loja = 906, caixa = 2, serie = 1, num_nfce = numero, rv = numero,
                    tipo_arq = 1, status_arq = 5, WsCstat = 539, WsxMotivo = "Duplicidade de NF-e com diferenca na Chave de Acesso",
                    ChaveNFe = "3525080000000000019165906" + numero.ToString("0000000000000000000")
                }.Gravar();

            string filial = null, mes = null, tipo = null;
            int linhas = -1, espera = 0;
            using (var detalhe = new Timer { Interval = 200 })
            using (var aviso = new AvisoManutencoesNFCe())
            {
                detalhe.Tick += (s, e) =>
                {
                    var janela = Application.OpenForms.OfType<frmDetalheManutencao>().FirstOrDefault();
                    if (janela == null || (Controle<DataGridView>(janela, "dtgDetalhe").Rows.Count < 2 && ++espera < 50)) return;
                    filial = Controle<ComboBox>(janela, "cboFilial").Text;
                    mes = Controle<ComboBox>(janela, "cboPeriodo").Text;
                    tipo = Controle<ComboBox>(janela, "cboTipo").Text;
                    linhas = Controle<DataGridView>(janela, "dtgDetalhe").Rows.Count;
                    janela.Close();
                };
                aviso.Show();
                Application.DoEvents();
                using (new ContextoDaTela(aviso))
                try
                {
                    aviso.cboFilial.SelectedIndex = aviso.cboFilial.FindStringExact("906");
                    aviso.dtpMes.Value = dia;
                    aviso.btnPesquisar.PerformClick();
                    DataGridViewRow linha = aviso.dtgOcorrencias.Rows.Cast<DataGridViewRow>().Single(r => Convert.ToInt32(r.Cells["codigo"].Value) == 539);
                    detalhe.Start();
                    Chama(aviso, "dtgOcorrencias_CellDoubleClick", aviso, new DataGridViewCellEventArgs(0, linha.Index));
                }
                finally
                {
                    clsGeralPainel.FecharAguarde = true;
                    aviso.Close();
                    Apoio.Executa($"delete from {tabela} where loja = 906");
                }
            }
            Assert.Equal("906", filial);
            Assert.StartsWith("08 - ", mes);
            Assert.Equal("Rejeitados", tipo);
            Assert.Equal(2, linhas);
        }
    }
}
