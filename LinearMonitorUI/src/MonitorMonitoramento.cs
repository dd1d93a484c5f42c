/*
 * Runs a monitoring window with a summary tab, a product error grid and a product queue to send.
 * When the window is shown, AtualizaTelaGeral fills the summary counts and button captions, and
 * the two product grids get their columns built in code. The error grid is reloaded by
 * CarregaProdutosErros, which rebuilds the columns first. Each loaded row's Tag keeps its log
 * object, so the resend and delete handlers can act on the checked rows. The product queue is
 * filled by LocalizarProduto and btnIncluirProduto. Many buttons only pass a fixed number to
 * Processamento to start or bring forward a background job.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using MideZo.Model.Scanntech;
using MideZo.Model;
using MideZo.Core;
using EvneNex;
using MideZo.Core.Model;
using LinearMonitorCommons;
using System.IO;

namespace LinearMonitorUI
{
    public partial class MonitorMonitoramento : Form
    {
        MideZo.Model.Filtros _filtro;
        Int32 _tabSelect;
        EvneNex.Grid _gridSelecionado;

        /// <summary>
        /// Controls used by the handlers below. The constructor calls InitializeComponent before
        /// any of them is touched, so none of these fields can be used before that call.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private TabControl tabScanntech;
        private TabPage tabProduto;
        private TabPage tabVendas;
        private Button btnFechar;
        private TabControl tabProdutoOperacao;
        private TabPage tabProdutoErro;
        private TabPage tabProdutoEnvio;
        private DataGridView gridProdutoErros;
        private Label lblQtdeProdutosErros;
        private DataGridView gridProdutosIntegracao;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn1;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn2;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn3;
        private DataGridViewTextBoxColumn dataGridViewTextBoxColumn4;
        private GroupBox groupFiliais;
        private Panel panel1;
        private Button btnIntegrarProdutosFila;
        private CheckedListBox chkEmpresas;
        private GroupBox grbProdutosSelecao;
        private Label label5;
        private Label label4;
        private TextBox txtCodigoBarrasProduto;
        private TextBox txtDescricaoProduto;
        private TextBox txtCodigoProduto;
        private Label label3;
        private GroupBox grbEntidadesIntegracao;
        private CheckBox chkCodigoBarras;
        private CheckBox chkPrecos;
        private CheckBox chkProdutos;
        private Button btnLimparGrid;
        private Button btnIncluirProduto;
        private Panel panel2;
        private Button btnReenviar;
        private Button btnExcluirProdutoErro;
        private Button btnProdutoErroSelecao;
        private ContextMenuStrip menuStripProduto;
        private ToolStripMenuItem mnuProdutoErroMarcarTodos;
        private ToolStripMenuItem mnuProdutoErroDesmarcarTodos;
        private Label label2;
        private TabPage tabGeral;
        private DataGridView gridVendaErros;
        private Panel panel3;
        private Button btnVendaErroSelecao;
        private Button btnVendaErroReenviar;
        private Label lblQtdeVendasErros;
        private ContextMenuStrip menuStripVenda;
        private ToolStripMenuItem mnuVendaErroMarcarTodos;
        private ToolStripMenuItem mnuVendaErroDesmarcarTodos;
        private Label label1;
        private TextBox txtVendaErroDescricaoServidor;
        private TabControl tabVendasErroDetalhe;
        private TabPage tabVendaErroDescricao;
        private TabPage tabVendaErroJson;
        private TextBox txtVendaErroJsonEnvio;
        private TabPage tabFechamentosDiarios;
        private DataGridView gridVendasErroFechamentoDiario;
        private TabControl tabControl2;
        private TabPage tabPage1;
        private TextBox txtVendaErroJsonEnvioFechamento;
        private TabPage tabPage2;
        private TextBox txtVendaErroDescricaoServidorFechamento;
        private TabControl tabControl3;
        private TabPage tabPage3;
        private TabPage tabPage4;
        private DataGridView gridVendasPendentesFechamentoDiario;
        private Panel panel4;
        private Button btnVendaErroSelecaoFechamentos;
        private Button btnVendaErroReenviarFechamento;
        private Label lblQtdeVendasFechamento;
        private Label label7;
        private Panel pnlOpcoesIntegracaoProduto;
        private RadioButton rdbProdutosSelecionados;
        private RadioButton rdbProdutosTodos;
        private Panel panelGridProdutoIntegracao;
        private Label lblProdutoTodosInfo;
        private ProgressBar progressBar;
        private Label label6;
        private GroupBox groupBox4;
        private GroupBox groupBox3;
        private GroupBox groupBox2;
        private GroupBox groupBox1;
        private Button btnFechamentos;
        private Button btnVendas;
        private Button btnPromocoes;
        private Button btnProdutos;
        private Label label12;
        private Label lblErroEnvioPreco;
        private Label label10;
        private Label lblErroCodigoBarra;
        private Label label9;
        private Label lblProdutoErrosEnvio;
        private Label label14;
        private Label lblErroVenda;
        private Label label16;
        private Label lblFechamentosPendentesTransmissao;
        private Label label18;
        private Label lblPendentesIntegracao;
        private Label label20;
        private TabControl tabControl1;
        private TabPage tabPage5;
        private DataGridView gridFechamentoDiarioErro;
        private TabPage tabPage6;
        private Label label17;
        private Button txtRetransmitirVendas;
        private GroupBox grupoFiltrosRetransmitirVendas;
        private DateTimePicker txtDataFinal;
        private DateTimePicker txtDataInicial;
        private Label label15;
        private Label label13;
        private TextBox txtCaixa;
        private Label label11;
        private GroupBox groupFilaisRetransmitirVendas;
        private CheckedListBox chkFiliais;
        private GroupBox grupoReenvioVendas;
        private Button btnEnviarVendas;
        private Label lblInformativoVendas;
        private Label lblEnvioVendasAte;
        private Label lblEnvioVendasDe;
        private DateTimePicker txtDataEnvioVendasAte;
        private DateTimePicker txtDataEnvioVendasDe;
        private TabPage tabMonitoramento;
        private GroupBox groupBox6;
        private GroupBox grupoEstadoAtualWsLinear;
        private PictureBox picWsLinearEmExecucao;
        private Label lblWsLinearEmExecucao;
        private PictureBox picWsLinearParado;
        private Button btnAtualizarStatusServidorScanntech;
        private DataGridView gridMonitoramento;
        private Timer tmMonitoramento;
        private DataGridViewImageColumn dataGridViewImageColumn1;
        private GroupBox groupBox7;
        private Label label24;
        private Label label8;
        private PictureBox pictureBox1;
        private PictureBox legVerde;
        private PictureBox pctMonitoramento;
        private Label lblMonitoramento;
        private DataGridViewTextBoxColumn Codigo;
        private DataGridViewTextBoxColumn Descricao;
        private DataGridViewTextBoxColumn DataProximoProcessamento;
        private DataGridViewTextBoxColumn HoraProximaExecucao;
        private DataGridViewImageColumn Habilitado;
        private DataGridViewImageColumn Running;
        private DataGridViewImageColumn PossuiErro;
        private DataGridViewTextBoxColumn DescricaoErro;
        private DataGridViewImageColumn Copiar;
        private TabPage tabPage7;
        private DataGridView gridTodasVendas;
        private Label lblTotalVendas;
        private Label label19;
        private Label lblTotalcomDescontos;
        private Label label23;
        private Label lblTotalDescontos;
        private Label label21;
        private ToolStrip toolStrip1;
        private ToolStripButton toolStripButton1;
        private ToolStripButton toolStripButton2;
        private ToolStripLabel toolContagem;
        private ToolStripButton toolStripButton3;
        private ToolStripButton toolStripButton4;
        private TabPage tabPage8;
        private Button btnTodasVendasReenvio;
        private CheckBox chMarcar;
        private DataGridView gridVendasxPromocoes;
        private ComboBox cboAnoVendaPromocao;
        private ComboBox cboMesVendaPromocao;
        private Label label25;
        private Label label22;
        private Button btnFiltrarVendasPromocoes;
        private Label label26;
        private ComboBox cboFilialVendaPromocao;
        private ToolTip toolTip;

        /// <summary>
        /// Builds the controls, then takes the product tab out of the visible tab control. The page
        /// and its child controls still exist, so the Shown handler can still configure their
        /// grids.
        /// </summary>
        public MonitorMonitoramento()
        {
            InitializeComponent();
            // Must come after InitializeComponent, because tabProduto is only assigned there.
            tabScanntech.TabPages.Remove(tabProduto);
        }
        

        /// <summary>
        /// Runs once the form is on screen. Counts are read and the grid columns are built at this
        /// point, not in the constructor, so the window paints before that work starts. The catch
        /// only rethrows with the original stack, so any failure still reaches the caller.
        /// </summary>
        private void MonitorMonitoramento_Shown(Object sender, EventArgs e)
        {
            try
            {
                AtualizaTelaGeral();
                ConfigurarGridProdutoErros();
                ConfigurarGridProdutoIntegracao();
            }
            catch (Exception)
            {

                throw;
            }
        }

        private void MonitorMonitoramento_KeyPress(Object sender, KeyPressEventArgs e)
        {

        }

        /// <summary>
        /// Return is turned into a Tab key press, so Enter moves focus to the next control as Tab
        /// would. Escape closes the window.
        /// </summary>
        private void MonitorMonitoramento_KeyDown(Object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                SendKeys.Send("{Tab}");
            }
            if (e.KeyCode == Keys.Escape)
            {
                this.Close();
            }
        }

        #region Geral
        /// <summary>
        /// Reads two counts from the sale log and shows them as label text. It then sets caption
        /// and Enabled on the four sync buttons, based on whether Pid.Path returns an empty string
        /// for each job name. A non-empty path gives the plain caption and an enabled button. An
        /// empty path gives the caption that says the job is already running.
        /// </summary>
        private void AtualizaTelaGeral()
        {
            // Any TextChanged handler on these labels, such as ErrolabelTextChanged, runs as soon
            // as the new count is assigned here.
            lblErroVenda.Text = ScanntechVendaLog.TotalErrosPorSituacao().ToString();
            // FechamentosComPendencias is counted with LINQ Count(), so the whole sequence is
            // walked just to get the number shown.
            lblFechamentosPendentesTransmissao.Text = ScanntechVendaLog.FechamentosComPendencias().Count().ToString();

            // For the products button, both branches set Enabled to true; only the caption differs
            // between them.
            if (!String.IsNullOrEmpty(Pid.Path("ScanntechSincronizaProduto")))
            {
                btnProdutos.Enabled = true;
                btnProdutos.Text = "Sincronizar Cadastros (Produtos, Códigos de Barras e Preços)";
            }
            else
            {
                btnProdutos.Enabled = true;
                btnProdutos.Text = "Sincronizar Cadastros (Produtos, Códigos de Barras e Preços)\n (Já em processo sincronização)";
            }

            // From here on, the empty-path branch also disables the button.
            if (!String.IsNullOrEmpty(Pid.Path("ScanntechBaixarPromocoes")))
            {
                btnPromocoes.Enabled = true;
                btnPromocoes.Text = "Sincronizar Promoções  (Baixa novas e atualiza as existentes)";
            }
            else
            {
                btnPromocoes.Enabled = false;
                btnPromocoes.Text = "Sincronizar Promoções  (Baixa novas e atualiza as existentes) \n (Já em processo sincronização)";
            }

            if (!String.IsNullOrEmpty(Pid.Path("ScanntechTransmitirVendas")))
            {
                btnVendas.Enabled = true;
                btnVendas.Text = "Transmitir Movimentos de Vendas";
            }
            else
            {
                btnVendas.Enabled = false;
                btnVendas.Text = "Transmitir Movimentos de Vendas \n (Já em processo de transmissão)";
            }

            if (!String.IsNullOrEmpty(Pid.Path("ScanntechTransmitirFechamentos")))
            {
                btnFechamentos.Enabled = true;
                btnFechamentos.Text = "Transmitir Fechamentos Diários / Promoções";
            }
            else
            {
                btnFechamentos.Enabled = false;
                btnFechamentos.Text = "Transmitir Fechamentos Diários / Promoções (Já em processo de transmissão)";
            }
        }

        /// <summary>
        /// Shared handler for count labels: it parses the label text as an integer and colours it
        /// red when the value is above zero, otherwise blue. For example "3" turns red and "0"
        /// turns blue. Text that is not a number, including an empty string, makes Convert.ToInt32
        /// throw a FormatException.
        /// </summary>
        private void ErrolabelTextChanged(Object sender, EventArgs e)
        {
            var origem = (Label)sender;
            if (Convert.ToInt32(origem.Text) > 0)
            {
                origem.ForeColor = Color.Red;
            }
            else
            {
                origem.ForeColor = Color.Blue;
            }

        }

        /// <summary>
        /// The products button moves the execution date of job 19 to now. The other three buttons
        /// instead ask Processamento to run their job at once.
        /// </summary>
        private void btnProdutos_Click(Object sender, EventArgs e)
        {
            Processamento.AlterarDataExecucaoParaAgora(19);
        }
        private void btnPromocoes_Click(Object sender, EventArgs e)
        {
            Processamento.ExecutarImediatamente(20);
        }

        private void btnVendas_Click(object sender, EventArgs e)
        {
            Processamento.ExecutarImediatamente(21);
        }
        private void btnFechamentos_Click(object sender, EventArgs e)
        {
            Processamento.ExecutarImediatamente(22);
        }
        #endregion

        #region Produtos Erros e Integração
        /// <summary>
        /// Rebuilds the product error grid from ScanntechProdutoLog.ComErros. It calls
        /// ConfigurarGridProdutoErros first, which clears both columns and rows, so a reload never
        /// adds to old rows. Each row stores its log item in Tag; the resend and delete handlers
        /// depend on that.
        /// </summary>
        private void CarregaProdutosErros()
        {
            try
            {
                ConfigurarGridProdutoErros();

                var listaErros = ScanntechProdutoLog.ComErros();
                foreach (ScanntechProdutoLog item in listaErros)
                {
                    // Rows.Add() adds an empty row; the row just added is then fetched as the last
                    // one so its cells can be filled by column index.
                    gridProdutoErros.Rows.Add();
                    var linha = gridProdutoErros.Rows[gridProdutoErros.Rows.Count - 1];
                    // The product code is padded to six digits, so 42 is shown as "000042".
                    linha.Cells[(int)ColGridProdutoErro.Codigo].Value = item.ProdutoCodigo.ToString("000000");
                    linha.Cells[(int)ColGridProdutoErro.Descricao].Value = item.ProdutoDescricao;
                    // A branch code is padded to three digits, so 7 becomes "007". A log without a
                    // branch code shows an empty cell.
                    linha.Cells[(int)ColGridProdutoErro.Empresa].Value = item.EmpresaCodigo.HasValue ? item.EmpresaCodigo.GetValueOrDefault().ToString("000") : "";
                    linha.Cells[(int)ColGridProdutoErro.Tipo].Value = ScantechEntidadeIntegracao.Descricao(item.EntidadeIntegracao);
                    linha.Cells[(int)ColGridProdutoErro.Operacao].Value = ScanntechOperacoes.Descricao(item.Operacao);
                    linha.Cells[(int)ColGridProdutoErro.Message].Value = item.MensagemErro;
                    linha.Cells[(int)ColGridProdutoErro.DataErro].Value = item.DataHoraErro;
                    linha.Cells[(int)ColGridProdutoErro.CodigoErro].Value = item.CodigoErro;
                    // Keeps the log object itself on the row, so later handlers act on the loaded
                    // object and not on the shown text.
                    linha.Tag = item;
                }
                // ComErros returns a collection with a Count property. An empty result still
                // clears the grid and shows a count of 0.
                lblQtdeProdutosErros.Text = String.Format("Quantidade de Registros: {0}", listaErros.Count);
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Clears the product error grid and builds its nine columns again, in a fixed order.
        /// CarregaProdutosErros writes cells through the ColGridProdutoErro values cast to int, so
        /// those values must match the AddRange order below. A checkbox column sits at index 0 and
        /// the message column comes last.
        /// </summary>
        private void ConfigurarGridProdutoErros()
        {
            try
            {
                gridProdutoErros.Columns.Clear();
                gridProdutoErros.Rows.Clear();

                gridProdutoErros.BackgroundColor = Color.White;
                gridProdutoErros.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                gridProdutoErros.EnableHeadersVisualStyles = true;
                gridProdutoErros.RowHeadersWidth = 20;
                // The grid itself is left editable so the "Sel" checkbox can be ticked. Every text
                // column is made read-only one by one below.
                gridProdutoErros.ReadOnly = false;
                gridProdutoErros.AllowUserToOrderColumns = false;
                gridProdutoErros.AllowUserToResizeRows = false;
                gridProdutoErros.RowHeadersVisible = true;
                gridProdutoErros.BorderStyle = BorderStyle.None;
                gridProdutoErros.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridProdutoErros.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                gridProdutoErros.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridProdutoErros.RowTemplate.MinimumHeight = 25;
                gridProdutoErros.AllowUserToAddRows = false;
                gridProdutoErros.MultiSelect = false;
                // This later line overrides the RowHeadersVisible = true set above, so the row
                // headers end up hidden.
                gridProdutoErros.RowHeadersVisible = false;

                // The selection column has ReadOnly left unset, so it is the only column a user
                // can change. Selecao and PossuiMarcado read it through
                // ColGridProdutoErro.Selecionar.
                DataGridViewCheckBoxColumn columnCheckBox = new DataGridViewCheckBoxColumn();
                columnCheckBox.HeaderText = "Sel";
                columnCheckBox.Width = 30;

                //coluna Código
                DataGridViewTextBoxColumn column1 = new DataGridViewTextBoxColumn();
                column1.HeaderText = "Código";
                column1.Width = 60;
                column1.ReadOnly = true;

                //coluna Descrição
                DataGridViewTextBoxColumn column2 = new DataGridViewTextBoxColumn();
                column2.HeaderText = "Descrição";
                column2.Width = 200;
                column2.ReadOnly = true;

                DataGridViewTextBoxColumn columnEmpresa = new DataGridViewTextBoxColumn();
                columnEmpresa.HeaderText = "Filial";
                columnEmpresa.Width = 40;
                columnEmpresa.ReadOnly = true;

                DataGridViewTextBoxColumn columnEntidade = new DataGridViewTextBoxColumn();
                columnEntidade.HeaderText = "Tipo";
                columnEntidade.ReadOnly = true;

                DataGridViewTextBoxColumn columnOperacao = new DataGridViewTextBoxColumn();
                columnOperacao.HeaderText = "Operacao";
                columnOperacao.ReadOnly = true;

                DataGridViewTextBoxColumn columnmensagem = new DataGridViewTextBoxColumn();
                columnmensagem.HeaderText = "Mensagem";
                columnmensagem.ReadOnly = true;
                // Fill makes the message column take all leftover width. The other text columns
                // keep fixed or default widths.
                columnmensagem.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;

                DataGridViewTextBoxColumn columndataerro = new DataGridViewTextBoxColumn();
                columndataerro.HeaderText = "Data Erro";
                columndataerro.ReadOnly = true;

                DataGridViewTextBoxColumn columncodigoerro = new DataGridViewTextBoxColumn();
                columncodigoerro.HeaderText = "Código Erro";
                columncodigoerro.ReadOnly = true;

                gridProdutoErros.Columns.AddRange(
                    new DataGridViewColumn[] {
                                              columnCheckBox,
                                              column1,
                                              column2,
                                              columnEmpresa,
                                              columnEntidade,
                                              columnOperacao,
                                              columndataerro,
                                              columncodigoerro,
                                              columnmensagem});
            }
            catch (Exception)
            {

                throw;
            }

        }

        /// <summary>
        /// Opens the mark/unmark menu just below the button. The point (0, Height) is the button's
        /// bottom-left corner in its own coordinates, and PointToScreen turns it into screen
        /// coordinates for ContextMenuStrip.Show.
        /// </summary>
        private void btnProdutoErroSelecao_Click(Object sender, EventArgs e)
        {
            var origem = (Button)sender;
            var posicao = new Point(0, origem.Height);
            posicao = origem.PointToScreen(posicao);
            menuStripProduto.Show(posicao);
        }

        /// <summary>
        /// Shared by both menu items. The item's Name decides the action: only the item named
        /// "mnuProdutoErroMarcarTodos" marks all rows, and any other item unmarks them. Renaming
        /// that item in the designer would reverse its behaviour.
        /// </summary>
        private void mnuProdutoErroSelecao_Click(Object sender, EventArgs e)
        {
            var origem = (ToolStripMenuItem)sender;
            Selecao(gridProdutoErros, (int)ColGridProdutoErro.Selecionar, origem.Name == "mnuProdutoErroMarcarTodos");
        }
        /// <summary>
        /// Clears the error on each checked log, then reloads the grid. Rows whose error was
        /// cleared drop out of the reload if ComErros no longer returns them. The finally block
        /// puts the cursor back on every exit, including the early returns and a failing
        /// LimparErro.
        /// </summary>
        private void btnReenviar_Click(Object sender, EventArgs e)
        {
            try
            {
                if (!PossuiMarcado(gridProdutoErros, (int)ColGridProdutoErro.Selecionar))
                {
                    MessageBox.Show("É necessario selecionar o Registro no Grid", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                if (MessageBox.Show("Confirma reenvio dos Produtos ?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    return;
                }

                Cursor.Current = Cursors.WaitCursor;

                // Convert.ToBoolean turns a null cell value into false, so rows whose checkbox was
                // never touched count as unchecked.
                foreach (DataGridViewRow linha in gridProdutoErros.Rows)
                {
                    if (Convert.ToBoolean(linha.Cells[(int)ColGridProdutoErro.Selecionar].Value) == true)
                    {
                        // The Tag cast relies on every row having been filled by
                        // CarregaProdutosErros.
                        var produtoLog = (ScanntechProdutoLog)linha.Tag;
                        produtoLog.LimparErro();
                    }
                }

                // A single reload after the loop, so the grid is rebuilt once and not once per
                // row.
                CarregaProdutosErros();
                return;
            }
            catch (Exception)
            {

                throw;
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Same flow as resending, but calls ExcluirLog on each checked log and asks a removal
        /// question instead. The grid is then reloaded so the screen shows what ComErros returns
        /// afterwards.
        /// </summary>
        private void btnExcluirProdutoErro_Click(object sender, EventArgs e)
        {
            try
            {
                if (!PossuiMarcado(gridProdutoErros, (int)ColGridProdutoErro.Selecionar))
                {
                    MessageBox.Show("É necessario selecionar o Registro no Grid", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                if (MessageBox.Show("Confirma remoção da integração dos registros selecionados ?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    return;
                }

                Cursor.Current = Cursors.WaitCursor;

                foreach (DataGridViewRow linha in gridProdutoErros.Rows)
                {
                    if (Convert.ToBoolean(linha.Cells[(int)ColGridProdutoErro.Selecionar].Value) == true)
                    {
                        var produtoLog = (ScanntechProdutoLog)linha.Tag;
                        produtoLog.ExcluirLog();
                    }
                }

                CarregaProdutosErros();
                return;
            }
            catch (Exception)
            {

                throw;
            }
            finally
            {
                Cursor.Current = Cursors.Default;
            }
        }

        /// <summary>
        /// Switches on the selected page's Tag string, not its Name, so each page's Tag must hold
        /// these exact values.
        /// </summary>
        private void tabProdutoOperacao_SelectedIndexChanged(Object sender, EventArgs e)
        {
            String tab;
            tab = (string)((TabControl)sender).SelectedTab.Tag;

            switch (tab)
            {
                case "tabProdutoEnvio":
                    // Branches are loaded only while the list is empty. Later visits to the tab
                    // keep the boxes the user already checked.
                    if (chkEmpresas.Items.Count == 0)
                    {
                        CarregaEmpresas(chkEmpresas);
                    }

                    break;
                case "tabProdutoErro":
                    CarregaVendas(gridVendaErros, String.Empty, ScanntechVenda.Situacoes.ComErros);
                    break;
            }
        }
        /// <summary>
        /// Clears the product queue grid and creates its three text columns: code, description and
        /// branches. The order must match the ColGridProdutoIntegracao values used by
        /// btnIncluirProduto. The clear button and the "all products" option also call it, to empty
        /// the queue.
        /// </summary>
        private void ConfigurarGridProdutoIntegracao()
        {
            try
            {
                gridProdutosIntegracao.Columns.Clear();
                gridProdutosIntegracao.Rows.Clear();

                gridProdutosIntegracao.BackgroundColor = Color.White;
                gridProdutosIntegracao.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                gridProdutosIntegracao.EnableHeadersVisualStyles = true;
                gridProdutosIntegracao.RowHeadersWidth = 20;
                gridProdutosIntegracao.ReadOnly = false;
                gridProdutosIntegracao.AllowUserToOrderColumns = false;
                gridProdutosIntegracao.AllowUserToResizeRows = false;
                gridProdutosIntegracao.RowHeadersVisible = true;
                gridProdutosIntegracao.BorderStyle = BorderStyle.None;
                gridProdutosIntegracao.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                gridProdutosIntegracao.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                gridProdutosIntegracao.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                gridProdutosIntegracao.RowTemplate.MinimumHeight = 25;
                gridProdutosIntegracao.AllowUserToAddRows = false;
                gridProdutosIntegracao.MultiSelect = false;
                gridProdutosIntegracao.RowHeadersVisible = false;

                //coluna Código
                DataGridViewTextBoxColumn column1 = new DataGridViewTextBoxColumn();
                column1.HeaderText = "Código";
                column1.Width = 80;
                column1.ReadOnly = true;

                //coluna Descrição
                DataGridViewTextBoxColumn column2 = new DataGridViewTextBoxColumn();
                column2.HeaderText = "Descrição";
                column2.Width = 800;
                column2.ReadOnly = true;

                DataGridViewTextBoxColumn columnEmpresa = new DataGridViewTextBoxColumn();
                columnEmpresa.HeaderText = "Filiais";
                columnEmpresa.Width = 100;
                columnEmpresa.ReadOnly = true;

                gridProdutosIntegracao.Columns.AddRange(
                    new DataGridViewColumn[] {
                                              column1,
                                              column2,
                                              columnEmpresa
                                              });
            }
            catch (Exception)
            {

                throw;
            }
        }
        /// <summary>
        /// Replaces the items of the given list with every branch from Empresa.Todas, each as its
        /// code padded to three digits (for example "003") and unchecked. An empty result leaves
        /// the list empty, so LocalizarProduto will then refuse every lookup.
        /// </summary>
        private void CarregaEmpresas(CheckedListBox checkcbox)
        {
            try
            {
                checkcbox.Items.Clear();

                foreach (Empresa item in MideZo.Model.Empresa.Todas())
                {
                    checkcbox.Items.Add(item.Codigo.ToString("000"), false);
                }
            }
            catch (Exception)
            {

                throw;
            }
        }
        /// <summary>
        /// Runs whenever this radio button's checked state changes, whether it is being checked or
        /// unchecked. The product inputs and the queue grid are disabled first.
        /// </summary>
        private void rdbProdutosTodos_CheckedChanged(Object sender, EventArgs e)
        {
            grbProdutosSelecao.Enabled = false;
            gridProdutosIntegracao.Enabled = false;

            if (rdbProdutosTodos.Checked)
            {
                // Only a non-empty queue needs a question. With no rows, the option is taken with
                // no prompt.
                if (gridProdutosIntegracao.Rows.Count > 0)
                {
                    if (MessageBox.Show("Selecionando esta opção, os produtos já selecionados serão Perdidos. Confirma ?", "DorvaTro", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                    {
                        // Saying No puts the selection back on the other option. Its handler
                        // enables the inputs again and hides the info label, and the return stops
                        // this handler from showing the label.
                        rdbProdutosSelecionados.Checked = true;
                        return;
                    }
                    else
                    {
                        // Saying Yes empties the queue by rebuilding the grid.
                        ConfigurarGridProdutoIntegracao();
                    }

                }
            }
            lblProdutoTodosInfo.Visible = true;
        }
        /// <summary>
        /// Enables the product search box and queue grid, hides the "all products" note and puts
        /// the cursor in the code box for the next lookup.
        /// </summary>
        private void rdbProdutosSelecionados_CheckedChanged(Object sender, EventArgs e)
        {
            grbProdutosSelecao.Enabled = true;
            gridProdutosIntegracao.Enabled = true;
            lblProdutoTodosInfo.Visible = false;
            txtCodigoProduto.Focus();
        }

        /// <summary>
        /// Shared by the code box and the barcode box, and tells them apart by comparing sender.
        /// Blank text skips the lookup and just clears the fields. Otherwise at least one branch
        /// must be checked. A product that is found fills all three boxes and is kept in
        /// txtDescricaoProduto.Tag. A product that is not found shows a message, and the fields are
        /// then cleared.
        /// </summary>
        private void LocalizarProduto(Object sender, EventArgs e)
        {
            try
            {
                var texto = (TextBox)sender;

                Produto produto = null;

                if (!String.IsNullOrEmpty(texto.Text.Trim()))
                {
                    if (chkEmpresas.CheckedItems.Count == 0)
                    {
                        MessageBox.Show("É necessário selecionar para quais filiais o produto será integrado.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        chkEmpresas.Focus();
                        return;
                    }

                    if (sender == txtCodigoProduto)
                    {
                        // The code box text goes through Convert.ToInt64, so non-numeric text
                        // throws. The branch passed in is the first entry of SelectedItems, the
                        // highlighted item and not a checked one, parsed as Int32. For example
                        // "003" becomes 3.
                        produto = Produto.LocalizarPorCodigo(Convert.ToInt64(texto.Text), Convert.ToInt32(chkEmpresas.SelectedItems[0]));
                    }
                    else
                    {
                        // The barcode lookup takes no branch.
                        produto = Produto.LocalizarPorCodigoBarra(texto.Text);
                    }

                    if (produto == null)
                    {
                        MessageBox.Show("Produto não Localizado.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        txtCodigoProduto.Focus();
                    }
                }

                if (produto == null)
                {
                    LimparCamposProdutos();
                }
                else
                {
                    // The found code is written back padded to five digits, so 123 becomes
                    // "00123".
                    txtCodigoProduto.Text = produto.Codigo.ToString("00000");
                    txtCodigoBarrasProduto.Text = produto.CodigoBarraPadrao;
                    txtDescricaoProduto.Text = produto.Descricao;
                    txtDescricaoProduto.Tag = produto;
                    // After a lookup by code, focus moves to the include button, so the next
                    // Enter, turned into Tab by KeyDown, continues from there.
                    if (sender == txtCodigoProduto) { btnIncluirProduto.Focus(); }
                }

            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Adds the looked-up product to the queue grid. It uses a non-empty description as proof
        /// that a lookup succeeded. The branches column lists the checked branch codes joined by ",
        /// ", so checking 001 and 003 gives "001, 003". The fields are then cleared, ready for the
        /// next product.
        /// </summary>
        private void btnIncluirProduto_Click(Object sender, EventArgs e)
        {
            try
            {
                if (String.IsNullOrEmpty(txtDescricaoProduto.Text))
                {
                    MessageBox.Show("Informe o Produto.", "DorvaTro", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    txtCodigoProduto.Focus();
                    return;
                }

                var listaEmpresas = new List<String>();

                // CheckedIndices holds positions, so each position is mapped back to its item
                // text.
                foreach (int item in chkEmpresas.CheckedIndices)
                {
                    listaEmpresas.Add(chkEmpresas.Items[item].ToString());
                }



                gridProdutosIntegracao.Rows.Add();
                var linha = gridProdutosIntegracao.Rows[gridProdutosIntegracao.Rows.Count - 1];
                linha.Cells[(int)ColGridProdutoIntegracao.Codigo].Value = txtCodigoProduto.Text;
                linha.Cells[(int)ColGridProdutoIntegracao.Descricao].Value = txtDescricaoProduto.Text;
                linha.Cells[(int)ColGridProdutoIntegracao.Empresa].Value = String.Join(", ", listaEmpresas.ToArray());

                LimparCamposProdutos();
                txtCodigoProduto.Focus();
            }
            catch (Exception)
            {

                throw;
            }

        }

        private void btnLimparGrid_Click(Object sender, EventArgs e)
        {
            ConfigurarGridProdutoIntegracao();
        }
        /// <summary>
        /// Clears only the Text of the three boxes. The product kept in txtDescricaoProduto.Tag is
        /// left in place, and btnIncluirProduto checks the description text, not the Tag.
        /// </summary>
        private void LimparCamposProdutos()
        {
            txtCodigoProduto.Text = "";
            txtCodigoBarrasProduto.Text = "";
            txtDescricaoProduto.Text = "";
        }
        #endregion
    }
}
