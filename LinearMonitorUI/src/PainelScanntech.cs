/*
 * A Windows Forms panel that shows Scanntech integration counters, a per-day follow-up grid, the
 * scheduled-job grid and the server status, and lets the user schedule jobs or resend sales for a
 * date range. A one-second timer calls timerAtualiza_Tick, which counts countTime down and, on
 * reaching zero, reloads the totals, rebuilds the per-day grid only when they changed, and always
 * reloads the job grid. Load, the refresh button, the resend button and the error-list button
 * force a refresh by setting countTime to 0 and calling the tick handler directly. The two private
 * enums map grid cell indexes to columns and must keep the column order built in code and in
 * InitializeComponent.
 */
namespace LinearMonitorUI
{
    using MideZo;
    using MideZo.Core.Model;
    using MideZo.Model.Scanntech;
    using MideZo.Modules.Processamentos.Scanntech;
    using LinearMonitorCommons;
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.Linq;
    using System.ServiceProcess;
    using System.Windows.Forms;

    public class PainelScanntech : Form
    {
        /// <summary>
        /// Owns the timer, because the timer is created with this container, so disposing it in
        /// Dispose also stops the timer.
        /// </summary>
        private IContainer components;
        private TableLayoutPanel tableLayoutPanel1;
        private TableLayoutPanel tableLayoutPanel3;
        private TableLayoutPanel tableLayoutPanel2;
        private GroupBox fraFechamentoPendente;
        private Label lblFechamentoPendente;
        private GroupBox fraVendasPendentes;
        private Label lblVendaPendente;
        private GroupBox fraVendasErro;
        private Label lblVendaErro;
        /// <summary>
        /// The per-day follow-up grid. Its columns are not set by the designer:
        /// ConfigurarGridFechamentoDiarioErros clears and recreates them on every reload.
        /// </summary>
        private DataGridView grdAcompanhamento;
        /// <summary>
        /// Set in InitializeComponent to tick every 1000 ms and to start enabled. The tick handler,
        /// the resend flow, the error-list flow and HabilitaCampos switch it off and on.
        /// </summary>
        private Timer timerAtualiza;
        private TableLayoutPanel tableLayoutPanel4;
        private Button bntBaixaPromocoes;
        private Button btnTransmitirFechamentos;
        private Button btnTransmitirVendas;
        private GroupBox fraEnvioVendas;
        private Button btnEnviarVendas;
        private Label lblEnvioVendasAte;
        private Label lblEnvioVendasDe;
        private DateTimePicker txtDataEnvioVendasAte;
        private DateTimePicker txtDataEnvioVendasDe;
        /// <summary>
        /// Seconds left before the next full refresh. It starts at the int default of 0, and a tick
        /// that finds 0 refreshes instead of counting down.
        /// </summary>
        private int countTime;
        /// <summary>
        /// Status line in the resend group that shows either the countdown or the "please wait"
        /// text.
        /// </summary>
        private Label label3;
        private TableLayoutPanel tableLayoutPanel6;
        private GroupBox grupoEstadoAtualWsLinear;
        private Button btnAtualizarStatusServidorScanntech;
        private PictureBox picWsLinearEmExecucao;
        private Label lblWsLinearEmExecucao;
        private PictureBox picWsLinearParado;
        private TableLayoutPanel tableLayoutPanel7;
        private GroupBox groupBox1;
        private Label lblUltimoEstoque;
        private GroupBox groupBox2;
        private Label lblEstoquesPendentes;
        private GroupBox groupBox3;
        private Label lblProdutosPendentes;
        private Button btnTransmitirStock;
        /// <summary>
        /// Holds 1 when stock integration is on and 0 otherwise. Only PainelScanntech_Load writes
        /// it, and the tick handler reads it.
        /// </summary>
        private int integracaoEstoques;
        /// <summary>
        /// Scheduled-job grid. Its nine columns come from InitializeComponent, and their order must
        /// match ColGridMonitoramento.
        /// </summary>
        private DataGridView gridMonitoramento;
        private DataGridViewTextBoxColumn Codigo;
        private DataGridViewTextBoxColumn Descricao;
        private DataGridViewTextBoxColumn DataProximoProcessamento;
        private DataGridViewTextBoxColumn HoraProximaExecucao;
        private DataGridViewTextBoxColumn Habilitado;
        private DataGridViewTextBoxColumn Running;
        private DataGridViewTextBoxColumn PossuiErro;
        private DataGridViewTextBoxColumn DescricaoErro;
        private DataGridViewImageColumn Copiar;
        private GroupBox groupDescricaoErro;
        private Label lblCopiar;
        private TextBox txtDescricaoErro;
        private Button btnAtualizarTela;
        private Button btnVendasErro;
        private DataGridViewImageColumn dataGridViewImageColumn1;
        /// <summary>
        /// Shows the version text that every full refresh rewrites.
        /// </summary>
        private Label lblVesaoLM;

        /// <summary>
        /// Only builds the controls. Data loading starts in the Load handler, not here.
        /// </summary>
        public PainelScanntech()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Runs once a second and counts down from 60, so the screen refreshes about once a minute.
        /// Anything that sets countTime to 0 and calls this method directly forces an immediate
        /// refresh.
        /// </summary>
        private void timerAtualiza_Tick(object sender, EventArgs e)
        {
            try
            {
                // Any value other than 0 only counts down. This branch does the full reload of
                // totals and grids.
                if (this.countTime == 0)
                {
                    // The waiting text is written first so it is visible while the queries below
                    // block the UI thread.
                    this.label3.Text = "Atualizando tela, aguarde...";
                    // The timer and the refresh button stay off while the queries run, so a slow
                    // refresh cannot start a second one. Both are turned back on at the end of
                    // this block.
                    this.timerAtualiza.Enabled = false;
                    this.btnAtualizarTela.Enabled = false;
                    // The wait cursor is put back to the default at the end of this block, or in
                    // the catch block if a query fails.
                    Cursor.Current = Cursors.WaitCursor;
                    // Atualiza Versão atual LinearMonitor
                    lblVesaoLM.Text = $"Versão LinearMonitor: {Util.VersaoAtualMideZo(true)}";

                    // The previous totals are read back from the labels, which hold "N0" text.
                    // Removing "." assumes the culture groups digits with a dot, so "1.234"
                    // becomes 1234.
                    long qtdeVendasErro = long.Parse(this.lblVendaErro.Text.Replace(".", ""));
                    // The old values must be read before the labels are overwritten below, because
                    // the change check compares old against new.
                    long qtdeVendasPendentes = long.Parse(this.lblVendaPendente.Text.Replace(".", ""));
                    long qtdeFechamPendentes = long.Parse(this.lblFechamentoPendente.Text.Replace(".", ""));

                    // The new totals are formatted with "N0", so they carry the culture's group
                    // separator that the parsing above and below removes again.
                    this.lblVendaErro.Text = ScanntechVendaLog.TotalErrosPorSituacao().ToString("N0");
                    this.lblVendaPendente.Text = ScanntechVendaLog.TotalVendasPendentes().ToString("N0");
                    // The pending-closing total is the number of items the query returns, counted
                    // with LINQ, not a stored total.
                    this.lblFechamentoPendente.Text = ScanntechVendaLog.FechamentosComPendencias(0).Count().ToString("N0");

                    // Stock totals are queried only when stock integration was switched on in the
                    // Load handler.
                    if (this.integracaoEstoques == 1)
                    {
                        // These three labels keep their designer text ("0", "0" and "__/__/____")
                        // when stock integration is off, because they are never written.
                        this.lblProdutosPendentes.Text = ScanntechStock.ProdutosPendentes().ToString("N0");
                        this.lblEstoquesPendentes.Text = ScanntechStock.EstoquesPendentes().ToString("N0");
                        this.lblUltimoEstoque.Text = ScanntechStock.UltimoEstoqueEnviado();
                    }

                    // The error-list button is enabled only while the freshly loaded error total
                    // is above zero.
                    this.btnVendasErro.Enabled = false;
                    if (long.Parse(this.lblVendaErro.Text.Replace(".", "")) > 0)
                    {
                        this.btnVendasErro.Enabled = true;
                    }

                    // The per-day grid is rebuilt only when a total changed or all three were zero
                    // before. The labels start at "0", so the first refresh always fills the grid.
                    // A resend also resets them to "0", which forces the grid to rebuild
                    // afterwards.
                    if ((qtdeVendasErro == 0 && qtdeVendasPendentes == 0 && qtdeFechamPendentes == 0) ||
                        qtdeVendasErro != long.Parse(this.lblVendaErro.Text.Replace(".", "")) ||
                        qtdeVendasPendentes != long.Parse(this.lblVendaPendente.Text.Replace(".", "")) ||
                        qtdeFechamPendentes != long.Parse(this.lblFechamentoPendente.Text.Replace(".", "")))
                    {
                        // This is skipped when all three totals are unchanged and not all zero.
                        // For example, 3/5/1 before and 3/5/1 after keeps the current rows and
                        // tinting.
                        this.CarregaFechamentoDiarioComErro();
                    }

                    // The job grid also resets the enabled state of the three job buttons, so it
                    // runs on every refresh to follow running jobs.
                    this.CarregaGridMonitoramento();

                    // This is reached only when every query succeeded. On failure the catch block
                    // restores the same controls.
                    this.timerAtualiza.Enabled = true;
                    this.btnAtualizarTela.Enabled = true;
                    Cursor.Current = Cursors.Default;
                    // This counts down to 0 over the next 60 ticks, and the tick after that
                    // refreshes again.
                    this.countTime = 60;
                }
                else
                {
                    // Example: after a refresh sets 60, the next tick shows 59, and the 60th tick
                    // shows 0.
                    this.countTime--;
                    this.label3.Text = $"A tela será atualizada em {this.countTime} segundos";
                }
            }
            catch (Exception exception)
            {
                // The catch block undoes the lock-out above and restarts the countdown from 60, so
                // a failing query is retried about a minute later and not on the next tick. Labels
                // already rewritten before the failure keep their new text.
                Cursor.Current = Cursors.Default;
                this.btnAtualizarTela.Enabled = true;
                this.countTime = 60;
                MessageBox.Show(exception.Message, "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                this.timerAtualiza.Enabled = true;
            }
        }

        /// <summary>
        /// Stock panels and the stock button stay hidden unless EstoquesHabilitado is 1.
        /// integracaoEstoques records that choice for the refresh.
        /// </summary>
        private void PainelScanntech_Load(object sender, EventArgs e)
        {
            try
            {
                // Configuration is read once here. Its stock flag and day limit decide the visible
                // panels and the default dates.
                ScanntechConfig scanntechConfig = new ScanntechConfig(0);
                int limiteDiasEnvio = scanntechConfig.LimiteDiasEnvio;
                // Every stock control is reset to hidden, and the flag to 0, before the config
                // flag is checked, so they only appear when the value is exactly 1.
                this.integracaoEstoques = 0;

                groupBox3.Visible = false;
                groupBox2.Visible = false;
                groupBox1.Visible = false;
                btnTransmitirStock.Visible = false;

                if (scanntechConfig.EstoquesHabilitado == 1)
                {
                    groupBox3.Visible = true;
                    groupBox2.Visible = true;
                    groupBox1.Visible = true;
                    btnTransmitirStock.Visible = true;
                    this.integracaoEstoques = 1;
                }

                // The default resend range runs from LimiteDiasEnvio days back to yesterday, which
                // are the bounds ConsisteCamposEnvioVendas enforces. For example, a limit of 7 on
                // day D gives D-7 to D-1.
                this.txtDataEnvioVendasDe.Value = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(limiteDiasEnvio * -1);
                this.txtDataEnvioVendasAte.Value = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-1);

                // Each tooltip is created here and stays attached to its button for the life of
                // the form.
                ToolTip toolTip11 = new ToolTip();
                toolTip11.SetToolTip(this.bntBaixaPromocoes, "Baixar novas promoções e atualizar existentes");
                ToolTip toolTip12 = new ToolTip();
                toolTip12.SetToolTip(this.btnTransmitirVendas, "Transmitir Vendas Pendentes imediatamente");
                ToolTip toolTip13 = new ToolTip();
                toolTip13.SetToolTip(this.btnTransmitirFechamentos, "Transmitir Fechamentos Pendentes imediatamente");
                ToolTip toolTip14 = new ToolTip();
                toolTip14.SetToolTip(this.btnTransmitirStock, "Transmitir Stock imediatamente");

                // countTime is still 0 here, so this call does a full refresh as soon as the form
                // opens.
                this.timerAtualiza_Tick(sender, e);
                // The server status is checked only here and from its own button, never by the
                // timer.
                this.VerificarStatusServidorScanntech();
            }
            catch (Exception exception)
            {
            }
        }

        /// <summary>
        /// Enter becomes Tab, and Escape closes the form.
        /// </summary>
        private void PainelScanntech_KeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                // Enter is turned into Tab so it moves focus to the next field.
                if (e.KeyCode == Keys.Return)
                {
                    SendKeys.Send("{Tab}");
                }
                else if (e.KeyCode == Keys.Escape)
                {
                    // Closing the form also goes through Dispose, which stops the timer along with
                    // the component container.
                    this.Close();
                }
            }
            catch (Exception exception)
            {
            }
        }

        /// <summary>
        /// Each job button only asks for the job to run now. The message confirms the scheduling,
        /// not that the job finished.
        /// </summary>
        private void bntBaixaPromocoes_Click(object sender, EventArgs e)
        {
            try
            {
                // These job ids match the numbers in the button captions. CarregaGridMonitoramento
                // uses the same ids to disable a button while its job is running.
                Processamento.ExecutarImediatamente(20);
                MessageBox.Show("Processamento agendado para execução imediata.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception exception)
            {
            }
        }

        private void btnTransmitirVendas_Click(object sender, EventArgs e)
        {
            try
            {
                // The vendas job. CarregaGridMonitoramento disables this button while a job with
                // id 21 is running.
                Processamento.ExecutarImediatamente(21);
                MessageBox.Show("Processamento agendado para execução imediata.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception exception)
            {
            }
        }

        private void btnTransmitirFechamentos_Click(object sender, EventArgs e)
        {
            try
            {
                // The fechamentos job. CarregaGridMonitoramento disables this button while a job
                // with id 22 is running.
                Processamento.ExecutarImediatamente(22);
                MessageBox.Show("Processamento agendado para execução imediata.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception exception)
            {
            }
        }

        /// <summary>
        /// Schedules job 115. This button is shown only when stock integration is on, and no code
        /// here disables it while that job runs.
        /// </summary>
        private void btnTransmitirStock_Click(object sender, EventArgs e)
        {
            try
            {
                Processamento.ExecutarImediatamente(115);
                MessageBox.Show("Processamento agendado para execução imediata.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception exception)
            {
            }
        }

        /// <summary>
        /// Cell indexes follow the ColgrdAcompanhamento order. Cell 0 is the hidden selection
        /// column, so data starts at index 1.
        /// </summary>
        private void CarregaFechamentoDiarioComErro()
        {
            try
            {
                // Columns and rows are recreated before any row is added, so the
                // ColgrdAcompanhamento indexes below refer to fresh columns.
                this.ConfigurarGridFechamentoDiarioErros();
                // Each log item from the query becomes one grid row. An empty result leaves the
                // grid with columns and no rows.
                foreach (ScanntechVendaLog log in ScanntechVendaLog.GridAcompanhamento(0))
                {
                    this.grdAcompanhamento.Rows.Add();
                    // Rows.Add() with no values appends a blank row at the end. The last row is
                    // then taken to fill its cells by index.
                    DataGridViewRow row = this.grdAcompanhamento.Rows[this.grdAcompanhamento.Rows.Count - 1];
                    row.Cells[(int)ColgrdAcompanhamento.DataVenda].Value = log.Data.ToString("dd/MM/yyyy");
                    row.Cells[(int)ColgrdAcompanhamento.Caixa].Value = log.Caixa;
                    // Zero-padded to three digits. For example, company 7 shows as "007".
                    row.Cells[(int)ColgrdAcompanhamento.Empresa].Value = log.EmpresaCodigo.ToString("000");
                    row.Cells[(int)ColgrdAcompanhamento.QtdeVendasTransmitidas].Value = log.QtdeVendasTransmitidas;
                    row.Cells[(int)ColgrdAcompanhamento.QtdeVendasPendentes].Value = log.QtdeVendasPendentes;
                    row.Cells[(int)ColgrdAcompanhamento.QtdeVendasErros].Value = log.QtdeVendasErros;
                    row.Cells[(int)ColgrdAcompanhamento.FechTransmitidos].Value = log.QtdeFechTransmitidas;
                    row.Cells[(int)ColgrdAcompanhamento.FechPendentes].Value = log.QtdeFechPendentes;
                    row.Cells[(int)ColgrdAcompanhamento.FechErros].Value = log.QtdeFechErros;
                    // The source log is kept in the row's Tag for later use with that row.
                    row.Tag = log;
                }
                // Tinting runs after all rows exist because it walks the whole grid.
                this.AcompanhamentoCompararColunas();
            }
            catch (Exception)
            {
                // The exception is rethrown to the caller. When the tick handler is the caller,
                // its catch block shows the message.
                throw;
            }
        }

        /// <summary>
        /// Applies the grid-wide style and then adds the ten columns in ColgrdAcompanhamento order.
        /// </summary>
        private void ConfigurarGridFechamentoDiarioErros()
        {
            try
            {
                // Clearing the columns also drops every row, so the grid is rebuilt from scratch
                // on each reload.
                this.grdAcompanhamento.Columns.Clear();
                this.grdAcompanhamento.Rows.Clear();
                this.grdAcompanhamento.BackgroundColor = Color.White;
                this.grdAcompanhamento.DefaultCellStyle.BackColor = Color.LightBlue;
                this.grdAcompanhamento.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
                this.grdAcompanhamento.EnableHeadersVisualStyles = true;
                this.grdAcompanhamento.RowHeadersWidth = 20;
                // The grid itself is editable, but every visible data column below is ReadOnly.
                // Only the hidden "Sel" checkbox column is left writable.
                this.grdAcompanhamento.ReadOnly = false;
                this.grdAcompanhamento.AllowUserToOrderColumns = false;
                this.grdAcompanhamento.AllowUserToResizeRows = false;
                this.grdAcompanhamento.RowHeadersVisible = true;
                this.grdAcompanhamento.BorderStyle = BorderStyle.None;
                this.grdAcompanhamento.CellBorderStyle = DataGridViewCellBorderStyle.Single;
                this.grdAcompanhamento.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
                this.grdAcompanhamento.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None;
                this.grdAcompanhamento.RowTemplate.MinimumHeight = 25;
                this.grdAcompanhamento.AllowUserToAddRows = false;
                this.grdAcompanhamento.MultiSelect = false;
                // This later setting overrides the earlier RowHeadersVisible = true, so row
                // headers end up hidden.
                this.grdAcompanhamento.RowHeadersVisible = false;

                // Hidden selection column at index 0. No code here writes its cells, and it only
                // keeps the other indexes starting at 1.
                DataGridViewCheckBoxColumn coluna000 = new DataGridViewCheckBoxColumn
                {
                    HeaderText = "Sel",
                    Width = 30,
                    Visible = false
                };
                DataGridViewTextBoxColumn coluna001 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Data Venda",
                    Width = 70,
                    ReadOnly = true,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };
                DataGridViewTextBoxColumn coluna002 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Caixa",
                    Width = 40,
                    ReadOnly = true,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };
                DataGridViewTextBoxColumn coluna003 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Loja",
                    ReadOnly = true,
                    Width = 35,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleCenter }
                };
                // "N0" shows the raw numbers with culture grouping and no decimals. For example, a
                // stored 1234 is displayed with a group separator, while the cell Value stays
                // 1234.
                DataGridViewTextBoxColumn coluna004 = new DataGridViewTextBoxColumn { HeaderText = "Vendas Transmit.", ReadOnly = true, Width = 60, DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" } };
                DataGridViewTextBoxColumn coluna005 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Vendas Pendentes",
                    ReadOnly = true,
                    Width = 60,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" }
                };
                DataGridViewTextBoxColumn coluna006 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Vendas c/ Erro",
                    ReadOnly = true,
                    Width = 60,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" }
                };
                DataGridViewTextBoxColumn coluna007 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Fech. Transmit.",
                    ReadOnly = true,
                    Width = 60,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" }
                };
                DataGridViewTextBoxColumn coluna008 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Fech. Pendentes",
                    ReadOnly = true,
                    Width = 60,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" }
                };
                DataGridViewTextBoxColumn coluna009 = new DataGridViewTextBoxColumn
                {
                    HeaderText = "Fech. c/ Erro",
                    ReadOnly = true,
                    Width = 64,
                    DefaultCellStyle = { Alignment = DataGridViewContentAlignment.MiddleRight, Format = "N0" }
                };
                // The order of this array sets the cell indexes used by
                // CarregaFechamentoDiarioComErro and AcompanhamentoCompararColunas.
                this.grdAcompanhamento.Columns.AddRange(new DataGridViewColumn[] { coluna000, coluna001, coluna002, coluna003, coluna004, coluna005, coluna006, coluna007, coluna008, coluna009 });
            }
            catch (Exception)
            {
                // The exception is rethrown so the failure reaches CarregaFechamentoDiarioComErro
                // and then the tick handler's message box.
                throw;
            }
        }

        /// <summary>
        /// Pending and error cells (5, 6, 8 and 9) are tinted when they are not zero. The
        /// transmitted columns 4 and 7 are never tinted.
        /// </summary>
        private void AcompanhamentoCompararColunas()
        {
            // An empty grid returns before the try block, so nothing is shown.
            if (this.grdAcompanhamento.Rows.Count == 0) { return; }

            try
            {
                // Each row is checked on its own. A cell whose Value is null makes ToString throw,
                // which ends the loop in the catch block below.
                foreach (DataGridViewRow row in this.grdAcompanhamento.Rows)
                {
                    // Cell values hold the raw numbers, and "N0" only affects display, so ToString
                    // gives "0" rather than a formatted string.
                    if (row.Cells[(int)ColgrdAcompanhamento.QtdeVendasPendentes].Value.ToString() != "" && row.Cells[(int)ColgrdAcompanhamento.QtdeVendasPendentes].Value.ToString() != "0")
                    {
                        // Light red (255, 192, 192), the same tint CarregaGridMonitoramento uses
                        // for job errors.
                        row.Cells[(int)ColgrdAcompanhamento.QtdeVendasPendentes].Style.BackColor = Color.FromArgb(0xff, 0xc0, 0xc0);
                    }
                    if (row.Cells[(int)ColgrdAcompanhamento.QtdeVendasErros].Value.ToString() != "" && row.Cells[(int)ColgrdAcompanhamento.QtdeVendasErros].Value.ToString() != "0")
                    {
                        row.Cells[(int)ColgrdAcompanhamento.QtdeVendasErros].Style.BackColor = Color.FromArgb(0xff, 0xc0, 0xc0);
                    }
                    if (row.Cells[(int)ColgrdAcompanhamento.FechPendentes].Value.ToString() != "" && row.Cells[(int)ColgrdAcompanhamento.FechPendentes].Value.ToString() != "0")
                    {
                        row.Cells[(int)ColgrdAcompanhamento.FechPendentes].Style.BackColor = Color.FromArgb(0xff, 0xc0, 0xc0);
                    }
                    if (row.Cells[(int)ColgrdAcompanhamento.FechErros].Value.ToString() != "" && row.Cells[(int)ColgrdAcompanhamento.FechErros].Value.ToString() != "0")
                    {
                        row.Cells[(int)ColgrdAcompanhamento.FechErros].Style.BackColor = Color.FromArgb(0xff, 0xc0, 0xc0);
                    }
                }
            }
            catch (Exception exception1)
            {
                // Unlike the other handlers in this form, a failure here is shown to the user
                // rather than ignored.
                MessageBox.Show(exception1.ToString());
            }
        }

        private void btnEnviarVendas_Click(object sender, EventArgs e)
        {
            try
            {
                // The timer is stopped before validation. The finally block always restarts it and
                // forces a refresh, even when validation fails or the user answers No.
                this.timerAtualiza.Enabled = false;
                // A false result already showed its own message and moved focus, so this handler
                // returns at once. The finally block still runs.
                if (!this.ConsisteCamposEnvioVendas())
                {
                    return;
                }
                // Only a Yes answer starts the resend. No simply falls through to the finally
                // block.
                if (MessageBox.Show("Confirma a execução do 'Reenvio de Vendas/Fechamento' do período informado?", "Linear Monitor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    // This locks the send controls and disables the timer, so no tick can run
                    // while the resend blocks.
                    this.HabilitaCampos(false);
                    // The old per-day rows are removed and repainted at once, so stale figures are
                    // not shown during the resend.
                    this.grdAcompanhamento.Rows.Clear();
                    this.grdAcompanhamento.Refresh();
                    // Zeroing the totals makes the refresh in the finally block see all-zero
                    // previous counts, so the grid is rebuilt after the resend.
                    this.lblVendaErro.Text = "0";
                    this.lblVendaPendente.Text = "0";
                    this.lblFechamentoPendente.Text = "0";
                    // This forces the cleared grid and zeroed labels to paint before the resend
                    // call blocks the UI thread.
                    this.Refresh();
                    // The picker values are passed as they are, time of day included. The success
                    // message appears only when the call returns true.
                    if (MideZo.Model.Scanntech.ScanntechVenda.ReenviarVendas(this.txtDataEnvioVendasDe.Value, this.txtDataEnvioVendasAte.Value))
                    {
                        MessageBox.Show("Solicitação de 'Reenvio de Vendas/Fechamento' do período informado concluído.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    }
                }
            }
            catch (MideZo.Model.Scanntech.ScanntechVendasException exception1)
            {
                // This validation exception from the resend is shown as a warning. Other exception
                // types are not caught here, but the finally block still runs before they leave
                // the handler.
                MessageBox.Show(exception1.Message, "Linear Monitor - Validação", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            finally
            {
                // HabilitaCampos(true) enables all three job buttons. The forced refresh below
                // runs CarregaGridMonitoramento again, which disables any whose job is still
                // running.
                this.HabilitaCampos(true);
                this.label3.Text = "Atualizando tela, aguarde...";
                this.countTime = 0;
                this.timerAtualiza.Enabled = true;
                this.timerAtualiza_Tick(sender, e);
            }
        }

        /// <summary>
        /// Accepts the range only if De &lt;= Até, De is no earlier than LimiteDiasEnvio days
        /// before the system date, and Até is no later than yesterday. On failure it resets the
        /// offending picker to its bound, focuses it, and returns false.
        /// </summary>
        private bool ConsisteCamposEnvioVendas()
        {
            // The day limit is read from configuration on each validation, not taken from the
            // value used in Load.
            int limiteDiasEnvio = new ScanntechConfig(0).LimiteDiasEnvio;
            // The system date is cut to midnight, so the bounds compare whole days with the
            // pickers' .Date values.
            DateTime date = LinearMonitorCommons.Helper.DataSistema().Date;

            try
            {
                DateTime dataInicial = this.txtDataEnvioVendasDe.Value.Date;

                // The checks run in order and stop at the first failure, so an inverted range is
                // reported before the age limit.
                if (dataInicial > this.txtDataEnvioVendasAte.Value.Date)
                {
                    MessageBox.Show("A data inicial do envio não pode ser maior que a data final.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    this.txtDataEnvioVendasDe.Focus();
                    return false;
                }
                else if (this.txtDataEnvioVendasDe.Value.Date < date.AddDays(limiteDiasEnvio * -1))
                {
                    MessageBox.Show($"Não pode ser enviado dados com um intervalo superior a {limiteDiasEnvio} dias. A Scanntech não aceita integração realizadas a mais de {limiteDiasEnvio} dias.", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    // With a limit of 30 on day D, De is pushed back to D-30.
                    this.txtDataEnvioVendasDe.Value = date.Date.AddDays(limiteDiasEnvio * -1);
                    this.txtDataEnvioVendasDe.Focus();
                    return false;
                }
                else if (this.txtDataEnvioVendasAte.Value.Date > date.AddDays(-1.0))
                {
                    MessageBox.Show("A data final de envio não pode ser superior a data " + date.AddDays(-1.0).ToString("dd/MM/yyyy") + ".", "Linear Monitor", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    // The reset value comes from a new DataSistema call, which matches the bound
                    // shown in the message above on the same day.
                    this.txtDataEnvioVendasAte.Value = LinearMonitorCommons.Helper.DataSistema().Date.AddDays(-1);
                    this.txtDataEnvioVendasAte.Focus();
                    return false;
                }
            }
            catch (Exception exception1)
            {
            }
            // This is reached when all three checks pass, and also when any of them throws,
            // because the empty catch block above falls through.
            return true;
        }

        /// <summary>
        /// false shows the wait cursor and locks the send controls and the timer. true restores
        /// them.
        /// </summary>
        private void HabilitaCampos(bool status)
        {
            try
            {
                if (!status)
                {
                    // Cursor.Current takes effect only while the UI thread is busy, which is the
                    // case during the resend call that follows.
                    Cursor.Current = Cursors.WaitCursor;
                }
                else
                {
                    Cursor.Current = Cursors.Default;
                }

                // The timer follows the same flag, so it stays off while fields are locked. The
                // resend's forced refresh turns it back on.
                this.timerAtualiza.Enabled = status;
                // Disabling this group also disables every control inside it: both date pickers
                // and the resend, refresh and error-list buttons.
                this.fraEnvioVendas.Enabled = status;
                this.grupoEstadoAtualWsLinear.Enabled = status;
                this.bntBaixaPromocoes.Enabled = status;
                this.btnTransmitirVendas.Enabled = status;
                this.btnTransmitirFechamentos.Enabled = status;
                // Repaints at once so the change shows before the following long call.
                this.Refresh();
            }
            catch (Exception exception1)
            {
            }
        }

        private void VerificarStatusServidorScanntech()
        {
            try
            {
                // A true result shows the running image and text, and false shows the stopped
                // ones. If the query throws, the status controls keep their current state.
                this.AtualizaStatusWSLinear(ScanntechMonitoramento.ServidorHabilitado());
            }
            catch (Exception exception1)
            {
            }
        }

        /// <summary>
        /// Both pictures sit at the same position, so exactly one is visible at a time.
        /// </summary>
        private void AtualizaStatusWSLinear(bool emExecucao)
        {
            try
            {
                this.picWsLinearEmExecucao.Visible = emExecucao;
                this.picWsLinearParado.Visible = !emExecucao;
                // The label text is set alongside the images, so the label and the picture always
                // show the same state after this call.
                this.lblWsLinearEmExecucao.Text = emExecucao ? "Em Execução" : "Parado";
            }
            catch (Exception)
            {
                // The exception is rethrown to the caller. VerificarStatusServidorScanntech then
                // catches it without a message.
                throw;
            }
        }

        /// <summary>
        /// The selected row index is saved before the rows are cleared, and the selection is
        /// restored by index after reloading.
        /// </summary>
        private void CarregaGridMonitoramento()
        {
            try
            {
                // 0 stands for both "no previous rows" and "first row selected". In both cases the
                // restore step below is skipped.
                int selRow = 0;
                if (this.gridMonitoramento.Rows.Count > 0)
                {
                    selRow = this.gridMonitoramento.CurrentCell.RowIndex;
                }

                // Only the rows are cleared. The designer columns stay, so ColGridMonitoramento
                // indexes keep pointing at the same columns.
                this.gridMonitoramento.Rows.Clear();
                this.gridMonitoramento.BackgroundColor = Color.White;
                this.gridMonitoramento.DefaultCellStyle.BackColor = Color.LightBlue;
                this.gridMonitoramento.AllowUserToOrderColumns = false;
                this.gridMonitoramento.AllowUserToResizeRows = false;

                this.gridMonitoramento.Columns[(int)ColGridMonitoramento.Habilitado].DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                this.gridMonitoramento.Columns[(int)ColGridMonitoramento.EmExecucao].DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;
                this.gridMonitoramento.Columns[(int)ColGridMonitoramento.PossuiErro].DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter;

                // The error box is blanked here. It is refilled below only when a row other than
                // the first is restored.
                this.txtDescricaoErro.Text = "";

                // All three job buttons are enabled first. The loop below disables only those
                // whose job (20, 21 or 22) is currently running.
                this.bntBaixaPromocoes.Enabled = true;
                this.btnTransmitirVendas.Enabled = true;
                this.btnTransmitirFechamentos.Enabled = true;

                // Itens monitoramento processamento
                foreach (ScanntechMonitoramento item in ScanntechMonitoramento.ListaProcessamentosScanntech())
                {
                    this.gridMonitoramento.Rows.Add();
                    DataGridViewRow row = this.gridMonitoramento.Rows[this.gridMonitoramento.Rows.Count - 1];
                    // Cell indexes follow the ColGridMonitoramento order. Cell 7 is the hidden
                    // error-text column that feeds the error box.
                    row.Cells[(int)ColGridMonitoramento.Codigo].Value = item.Id.ToString("000");
                    row.Cells[(int)ColGridMonitoramento.Descricao].Value = item.Descricao;
                    // The one next-run timestamp is split into a date column and a time column.
                    row.Cells[(int)ColGridMonitoramento.Data].Value = item.DataHoraProximaExecucao.ToString("dd/MM/yyyy");
                    row.Cells[(int)ColGridMonitoramento.Hora].Value = item.DataHoraProximaExecucao.ToString("HH:mm:ss");
                    row.Cells[(int)ColGridMonitoramento.Habilitado].Value = item.Habilitado ? "SIM" : "NAO";
                    row.Cells[(int)ColGridMonitoramento.EmExecucao].Value = item.EmExecucao ? "SIM" : "NAO";
                    row.Cells[(int)ColGridMonitoramento.PossuiErro].Value = item.PossuiErro ? "SIM" : "NAO";
                    if (item.PossuiErro)
                    {
                        row.Cells[(int)ColGridMonitoramento.PossuiErro].Style.BackColor = Color.FromArgb(0xff, 0xc0, 0xc0);
                    }
                    // This hidden column feeds the error box. It holds text only for jobs that
                    // report an error, so the box stays empty for the others.
                    row.Cells[(int)ColGridMonitoramento.DescricaoErro].Value = item.PossuiErro ? item.DescricaoErro : "";

                    // A button is disabled when any listed job with its id is running. With no
                    // matching job it stays enabled from the step above.
                    if (item.EmExecucao && item.Id == 20)
                    {
                        this.bntBaixaPromocoes.Enabled = false;
                    }
                    if (item.EmExecucao && item.Id == 21)
                    {
                        this.btnTransmitirVendas.Enabled = false;
                    }
                    if (item.EmExecucao && item.Id == 22)
                    {
                        this.btnTransmitirFechamentos.Enabled = false;
                    }
                }

                // Row 0 is what the grid selects after a reload, so selection is restored only for
                // a later row.
                if (this.gridMonitoramento.Rows.Count > 0 && selRow > 0)
                {
                    // The row is restored by position only. If the list now has selRow rows or
                    // fewer, Rows[selRow] throws and the exception reaches the caller.
                    this.gridMonitoramento.Rows[0].Selected = false;
                    this.gridMonitoramento.Rows[selRow].Selected = true;
                    // Column 1 (Descricao) becomes the current cell, which moves the grid's
                    // current row to the restored row.
                    this.gridMonitoramento.CurrentCell = this.gridMonitoramento[1, selRow];
                    this.txtDescricaoErro.Text = this.gridMonitoramento.Rows[selRow].Cells[(int)ColGridMonitoramento.DescricaoErro].Value.ToString();
                }
            }
            catch (Exception)
            {
                // The exception is rethrown so the calling refresh or button handler decides how
                // to report it.
                throw;
            }
        }

        private void btnAtualizarStatusServidorScanntech_Click(object sender, EventArgs e)
        {
            try
            {
                // Rechecks the server status and reloads the job grid only. The totals, the
                // per-day grid and the countdown are not touched.
                this.VerificarStatusServidorScanntech();
                this.CarregaGridMonitoramento();
            }
            catch (Exception exception1)
            {
            }
        }

        private void lblCopiar_Click(object sender, EventArgs e)
        {
            try
            {
                // The wait cursor is put back after the copy. If SetText throws, the catch block
                // skips that reset.
                Cursor.Current = Cursors.WaitCursor;
                // Clipboard.SetText throws ArgumentException on an empty string, so an empty error
                // box is never copied.
                if (this.txtDescricaoErro.Text != "")
                {
                    Clipboard.SetText(this.txtDescricaoErro.Text);
                }
                Cursor.Current = Cursors.Default;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The error box is cleared first, so clicking an empty grid leaves it blank. Otherwise it
        /// shows the hidden error text from column 7 of the current row.
        /// </summary>
        private void gridMonitoramento_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            try
            {
                this.txtDescricaoErro.Text = "";

                if (this.gridMonitoramento.RowCount == 0)
                {
                    return;
                }

                // The row comes from CurrentCell, not e.RowIndex, so a click on a column header
                // shows the text of the row that is already current.
                int selRow = this.gridMonitoramento.CurrentCell.RowIndex;

                this.txtDescricaoErro.Text = this.gridMonitoramento.Rows[selRow].Cells[(int)ColGridMonitoramento.DescricaoErro].Value.ToString();
            }
            catch (Exception exception1)
            {
            }
        }

        /// <summary>
        /// Forces a full refresh now and restarts the 60-second countdown.
        /// </summary>
        private void btnAtualizarTela_Click(object sender, EventArgs e)
        {
            try
            {
                this.label3.Text = "Atualizando tela, aguarde...";
                // Setting countTime to 0 makes the direct tick call do a full refresh now instead
                // of counting down.
                this.countTime = 0;
                this.timerAtualiza_Tick(sender, e);
            }
            catch (Exception exception1)
            {
            }
        }

        private void btnVendasErro_Click(object sender, EventArgs e)
        {
            // The timer stays off while the modal error list is open. The forced refresh
            // afterwards turns it back on.
            this.timerAtualiza.Enabled = false;
            // The dialog is modal and runs while the timer is off.
            PainelScanntech_VendasErro form = new PainelScanntech_VendasErro();
            form.StartPosition = FormStartPosition.CenterScreen;
            form.ShowDialog();
            // Closing a form shown with ShowDialog does not dispose it, so it is disposed here by
            // hand.
            form.Dispose();

            try
            {
                this.label3.Text = "Atualizando tela, aguarde...";
                this.countTime = 0;
                // The forced refresh reloads the totals. The error-list button stays enabled only
                // if errors remain.
                this.timerAtualiza_Tick(sender, e);
            }
            catch (Exception exception1)
            {
            }
        }

        /// <summary>
        /// Disposes the container, and the timer with it, before the base form releases its
        /// controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the layout, gives each total label a starting text of "0", defines the job-grid
        /// columns in ColGridMonitoramento order, and wires the Load, KeyDown, Click, CellClick and
        /// timer Tick handlers.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DataGridViewCellStyle style1 = new DataGridViewCellStyle();
            DataGridViewCellStyle style2 = new DataGridViewCellStyle();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(PainelScanntech));
            this.tableLayoutPanel1 = new TableLayoutPanel();
            this.tableLayoutPanel6 = new TableLayoutPanel();
            this.grupoEstadoAtualWsLinear = new GroupBox();
            this.btnAtualizarStatusServidorScanntech = new Button();
            this.picWsLinearEmExecucao = new PictureBox();
            this.lblWsLinearEmExecucao = new Label();
            this.picWsLinearParado = new PictureBox();
            this.tableLayoutPanel7 = new TableLayoutPanel();
            this.groupBox1 = new GroupBox();
            this.lblUltimoEstoque = new Label();
            this.groupBox2 = new GroupBox();
            this.lblEstoquesPendentes = new Label();
            this.groupBox3 = new GroupBox();
            this.lblProdutosPendentes = new Label();
            this.btnTransmitirStock = new Button();
            this.gridMonitoramento = new DataGridView();
            this.Codigo = new DataGridViewTextBoxColumn();
            this.Descricao = new DataGridViewTextBoxColumn();
            this.DataProximoProcessamento = new DataGridViewTextBoxColumn();
            this.HoraProximaExecucao = new DataGridViewTextBoxColumn();
            this.Habilitado = new DataGridViewTextBoxColumn();
            this.Running = new DataGridViewTextBoxColumn();
            this.PossuiErro = new DataGridViewTextBoxColumn();
            this.DescricaoErro = new DataGridViewTextBoxColumn();
            this.Copiar = new DataGridViewImageColumn();
            this.groupDescricaoErro = new GroupBox();
            this.lblCopiar = new Label();
            this.txtDescricaoErro = new TextBox();
            this.tableLayoutPanel3 = new TableLayoutPanel();
            this.fraEnvioVendas = new GroupBox();
            this.btnVendasErro = new Button();
            this.btnAtualizarTela = new Button();
            this.label3 = new Label();
            this.btnEnviarVendas = new Button();
            this.lblEnvioVendasAte = new Label();
            this.lblEnvioVendasDe = new Label();
            this.txtDataEnvioVendasAte = new DateTimePicker();
            this.txtDataEnvioVendasDe = new DateTimePicker();
            this.grdAcompanhamento = new DataGridView();
            this.tableLayoutPanel2 = new TableLayoutPanel();
            this.fraFechamentoPendente = new GroupBox();
            this.lblFechamentoPendente = new Label();
            this.fraVendasPendentes = new GroupBox();
            this.lblVendaPendente = new Label();
            this.fraVendasErro = new GroupBox();
            this.lblVendaErro = new Label();
            this.tableLayoutPanel4 = new TableLayoutPanel();
            this.btnTransmitirFechamentos = new Button();
            this.btnTransmitirVendas = new Button();
            this.bntBaixaPromocoes = new Button();
            this.timerAtualiza = new Timer(this.components);
            this.dataGridViewImageColumn1 = new DataGridViewImageColumn();
            this.lblVesaoLM = new Label();
            this.tableLayoutPanel1.SuspendLayout();
            this.tableLayoutPanel6.SuspendLayout();
            this.grupoEstadoAtualWsLinear.SuspendLayout();
            ((ISupportInitialize)this.picWsLinearEmExecucao).BeginInit();
            ((ISupportInitialize)this.picWsLinearParado).BeginInit();
            this.tableLayoutPanel7.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            ((ISupportInitialize)this.gridMonitoramento).BeginInit();
            this.groupDescricaoErro.SuspendLayout();
            this.tableLayoutPanel3.SuspendLayout();
            this.fraEnvioVendas.SuspendLayout();
            ((ISupportInitialize)this.grdAcompanhamento).BeginInit();
            this.tableLayoutPanel2.SuspendLayout();
            this.fraFechamentoPendente.SuspendLayout();
            this.fraVendasPendentes.SuspendLayout();
            this.fraVendasErro.SuspendLayout();
            this.tableLayoutPanel4.SuspendLayout();
            this.SuspendLayout();
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 42F));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 58F));
            this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanel6, 0, 0);
            this.tableLayoutPanel1.Controls.Add(this.tableLayoutPanel3, 0, 0);
            this.tableLayoutPanel1.Location = new System.Drawing.Point(8, 5);
            this.tableLayoutPanel1.Margin = new Padding(4);
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.RowCount = 1;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel1.Size = new System.Drawing.Size(1665, 912);
            this.tableLayoutPanel1.TabIndex = 0;
            // 
            // tableLayoutPanel6
            // 
            this.tableLayoutPanel6.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel6.AutoSize = true;
            this.tableLayoutPanel6.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel6.ColumnCount = 1;
            this.tableLayoutPanel6.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel6.Controls.Add(this.lblVesaoLM, 0, 5);
            this.tableLayoutPanel6.Controls.Add(this.grupoEstadoAtualWsLinear, 0, 2);
            this.tableLayoutPanel6.Controls.Add(this.tableLayoutPanel7, 0, 0);
            this.tableLayoutPanel6.Controls.Add(this.btnTransmitirStock, 0, 1);
            this.tableLayoutPanel6.Controls.Add(this.gridMonitoramento, 0, 3);
            this.tableLayoutPanel6.Controls.Add(this.groupDescricaoErro, 0, 4);
            this.tableLayoutPanel6.Location = new System.Drawing.Point(703, 4);
            this.tableLayoutPanel6.Margin = new Padding(4);
            this.tableLayoutPanel6.Name = "tableLayoutPanel6";
            this.tableLayoutPanel6.RowCount = 6;
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 123F));
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 43F));
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 123F));
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 166F));
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 186F));
            this.tableLayoutPanel6.RowStyles.Add(new RowStyle(SizeType.Absolute, 368F));
            this.tableLayoutPanel6.Size = new System.Drawing.Size(958, 904);
            this.tableLayoutPanel6.TabIndex = 7;
            // 
            // grupoEstadoAtualWsLinear
            // 
            this.grupoEstadoAtualWsLinear.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.grupoEstadoAtualWsLinear.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.grupoEstadoAtualWsLinear.Controls.Add(this.btnAtualizarStatusServidorScanntech);
            this.grupoEstadoAtualWsLinear.Controls.Add(this.picWsLinearEmExecucao);
            this.grupoEstadoAtualWsLinear.Controls.Add(this.lblWsLinearEmExecucao);
            this.grupoEstadoAtualWsLinear.Controls.Add(this.picWsLinearParado);
            this.grupoEstadoAtualWsLinear.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.grupoEstadoAtualWsLinear.ForeColor = System.Drawing.Color.Blue;
            this.grupoEstadoAtualWsLinear.Location = new System.Drawing.Point(4, 170);
            this.grupoEstadoAtualWsLinear.Margin = new Padding(4);
            this.grupoEstadoAtualWsLinear.Name = "grupoEstadoAtualWsLinear";
            this.grupoEstadoAtualWsLinear.Padding = new Padding(4);
            this.grupoEstadoAtualWsLinear.Size = new System.Drawing.Size(950, 113);
            this.grupoEstadoAtualWsLinear.TabIndex = 29;
            this.grupoEstadoAtualWsLinear.TabStop = false;
            this.grupoEstadoAtualWsLinear.Text = " Status Servidor Scanntech ";
            // 
            // btnAtualizarStatusServidorScanntech
            // 
            this.btnAtualizarStatusServidorScanntech.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.btnAtualizarStatusServidorScanntech.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnAtualizarStatusServidorScanntech.Image = global::LinearMonitorUI.Properties.Resources.refresh;
            this.btnAtualizarStatusServidorScanntech.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnAtualizarStatusServidorScanntech.Location = new System.Drawing.Point(169, 55);
            this.btnAtualizarStatusServidorScanntech.Margin = new Padding(3, 2, 3, 2);
            this.btnAtualizarStatusServidorScanntech.Name = "btnAtualizarStatusServidorScanntech";
            this.btnAtualizarStatusServidorScanntech.Size = new System.Drawing.Size(168, 41);
            this.btnAtualizarStatusServidorScanntech.TabIndex = 24;
            this.btnAtualizarStatusServidorScanntech.Text = "Consultar Status";
            this.btnAtualizarStatusServidorScanntech.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.btnAtualizarStatusServidorScanntech.UseVisualStyleBackColor = true;
            this.btnAtualizarStatusServidorScanntech.Click += new EventHandler(this.btnAtualizarStatusServidorScanntech_Click);
            // 
            // picWsLinearEmExecucao
            // 
            this.picWsLinearEmExecucao.Image = global::LinearMonitorUI.Properties.Resources.engrenagem_gif;
            this.picWsLinearEmExecucao.Location = new System.Drawing.Point(7, 22);
            this.picWsLinearEmExecucao.Margin = new Padding(4);
            this.picWsLinearEmExecucao.Name = "picWsLinearEmExecucao";
            this.picWsLinearEmExecucao.Size = new System.Drawing.Size(117, 82);
            this.picWsLinearEmExecucao.SizeMode = PictureBoxSizeMode.StretchImage;
            this.picWsLinearEmExecucao.TabIndex = 21;
            this.picWsLinearEmExecucao.TabStop = false;
            this.picWsLinearEmExecucao.Visible = false;
            // 
            // lblWsLinearEmExecucao
            // 
            this.lblWsLinearEmExecucao.Font = new Font("Malgun Gothic", (float)14.25F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblWsLinearEmExecucao.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblWsLinearEmExecucao.Location = new System.Drawing.Point(163, 20);
            this.lblWsLinearEmExecucao.Margin = new Padding(4, 0, 4, 0);
            this.lblWsLinearEmExecucao.Name = "lblWsLinearEmExecucao";
            this.lblWsLinearEmExecucao.Size = new System.Drawing.Size(177, 33);
            this.lblWsLinearEmExecucao.TabIndex = 23;
            this.lblWsLinearEmExecucao.Text = "Em Execução";
            this.lblWsLinearEmExecucao.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // picWsLinearParado
            // 
            this.picWsLinearParado.Image = global::LinearMonitorUI.Properties.Resources.engrenagem;
            this.picWsLinearParado.Location = new System.Drawing.Point(7, 22);
            this.picWsLinearParado.Margin = new Padding(4);
            this.picWsLinearParado.Name = "picWsLinearParado";
            this.picWsLinearParado.Size = new System.Drawing.Size(117, 82);
            this.picWsLinearParado.SizeMode = PictureBoxSizeMode.StretchImage;
            this.picWsLinearParado.TabIndex = 22;
            this.picWsLinearParado.TabStop = false;
            // 
            // tableLayoutPanel7
            // 
            this.tableLayoutPanel7.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel7.ColumnCount = 3;
            this.tableLayoutPanel7.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel7.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel7.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel7.Controls.Add(this.groupBox1, 0, 0);
            this.tableLayoutPanel7.Controls.Add(this.groupBox2, 0, 0);
            this.tableLayoutPanel7.Controls.Add(this.groupBox3, 0, 0);
            this.tableLayoutPanel7.Location = new System.Drawing.Point(4, 4);
            this.tableLayoutPanel7.Margin = new Padding(4);
            this.tableLayoutPanel7.Name = "tableLayoutPanel7";
            this.tableLayoutPanel7.RowCount = 1;
            this.tableLayoutPanel7.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel7.Size = new System.Drawing.Size(950, 113);
            this.tableLayoutPanel7.TabIndex = 32;
            // 
            // groupBox1
            // 
            this.groupBox1.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.groupBox1.Controls.Add(this.lblUltimoEstoque);
            this.groupBox1.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.groupBox1.ForeColor = System.Drawing.Color.Blue;
            this.groupBox1.Location = new System.Drawing.Point(636, 4);
            this.groupBox1.Margin = new Padding(4);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Padding = new Padding(4);
            this.groupBox1.Size = new System.Drawing.Size(310, 105);
            this.groupBox1.TabIndex = 5;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = " Último Estoque Enviado";
            // 
            // lblUltimoEstoque
            // 
            this.lblUltimoEstoque.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblUltimoEstoque.BackColor = System.Drawing.Color.Transparent;
            this.lblUltimoEstoque.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblUltimoEstoque.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblUltimoEstoque.Location = new System.Drawing.Point(12, 43);
            this.lblUltimoEstoque.Margin = new Padding(4, 0, 4, 0);
            this.lblUltimoEstoque.Name = "lblUltimoEstoque";
            this.lblUltimoEstoque.Size = new System.Drawing.Size(295, 51);
            this.lblUltimoEstoque.TabIndex = 2;
            this.lblUltimoEstoque.Text = "__/__/____";
            this.lblUltimoEstoque.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // groupBox2
            // 
            this.groupBox2.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.groupBox2.Controls.Add(this.lblEstoquesPendentes);
            this.groupBox2.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.groupBox2.ForeColor = System.Drawing.Color.Blue;
            this.groupBox2.Location = new System.Drawing.Point(320, 4);
            this.groupBox2.Margin = new Padding(4);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Padding = new Padding(4);
            this.groupBox2.Size = new System.Drawing.Size(308, 105);
            this.groupBox2.TabIndex = 4;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = " Estoques Pendentes ";
            // 
            // lblEstoquesPendentes
            // 
            this.lblEstoquesPendentes.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblEstoquesPendentes.BackColor = System.Drawing.Color.Transparent;
            this.lblEstoquesPendentes.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblEstoquesPendentes.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblEstoquesPendentes.Location = new System.Drawing.Point(12, 43);
            this.lblEstoquesPendentes.Margin = new Padding(4, 0, 4, 0);
            this.lblEstoquesPendentes.Name = "lblEstoquesPendentes";
            this.lblEstoquesPendentes.Size = new System.Drawing.Size(296, 51);
            this.lblEstoquesPendentes.TabIndex = 2;
            this.lblEstoquesPendentes.Text = "0";
            this.lblEstoquesPendentes.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // groupBox3
            // 
            this.groupBox3.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.groupBox3.Controls.Add(this.lblProdutosPendentes);
            this.groupBox3.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.groupBox3.ForeColor = System.Drawing.Color.Blue;
            this.groupBox3.Location = new System.Drawing.Point(4, 4);
            this.groupBox3.Margin = new Padding(4);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Padding = new Padding(4);
            this.groupBox3.Size = new System.Drawing.Size(308, 105);
            this.groupBox3.TabIndex = 3;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = " Produtos Pendentes ";
            // 
            // lblProdutosPendentes
            // 
            this.lblProdutosPendentes.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblProdutosPendentes.BackColor = System.Drawing.Color.Transparent;
            this.lblProdutosPendentes.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblProdutosPendentes.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblProdutosPendentes.Location = new System.Drawing.Point(5, 43);
            this.lblProdutosPendentes.Margin = new Padding(4, 0, 4, 0);
            this.lblProdutosPendentes.Name = "lblProdutosPendentes";
            this.lblProdutosPendentes.Size = new System.Drawing.Size(296, 51);
            this.lblProdutosPendentes.TabIndex = 2;
            this.lblProdutosPendentes.Text = "0";
            this.lblProdutosPendentes.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // btnTransmitirStock
            // 
            this.btnTransmitirStock.Location = new System.Drawing.Point(4, 127);
            this.btnTransmitirStock.Margin = new Padding(4);
            this.btnTransmitirStock.Name = "btnTransmitirStock";
            this.btnTransmitirStock.Size = new System.Drawing.Size(219, 34);
            this.btnTransmitirStock.TabIndex = 33;
            this.btnTransmitirStock.TabStop = false;
            this.btnTransmitirStock.Text = "115 - Transmitir Stock";
            this.btnTransmitirStock.UseVisualStyleBackColor = true;
            this.btnTransmitirStock.Click += new EventHandler(this.btnTransmitirStock_Click);
            // 
            // gridMonitoramento
            // 
            this.gridMonitoramento.AllowUserToAddRows = false;
            this.gridMonitoramento.AllowUserToDeleteRows = false;
            this.gridMonitoramento.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.gridMonitoramento.BorderStyle = BorderStyle.None;
            this.gridMonitoramento.CausesValidation = false;
            this.gridMonitoramento.CellBorderStyle = DataGridViewCellBorderStyle.None;
            this.gridMonitoramento.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            this.gridMonitoramento.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gridMonitoramento.Columns.AddRange(new DataGridViewColumn[] {
            this.Codigo,
            this.Descricao,
            this.DataProximoProcessamento,
            this.HoraProximaExecucao,
            this.Habilitado,
            this.Running,
            this.PossuiErro,
            this.DescricaoErro,
            this.Copiar});
            this.gridMonitoramento.EditMode = DataGridViewEditMode.EditOnEnter;
            this.gridMonitoramento.Location = new System.Drawing.Point(4, 293);
            this.gridMonitoramento.Margin = new Padding(4);
            this.gridMonitoramento.Name = "gridMonitoramento";
            this.gridMonitoramento.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            this.gridMonitoramento.RowHeadersVisible = false;
            this.gridMonitoramento.RowHeadersWidth = 51;
            this.gridMonitoramento.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.gridMonitoramento.Size = new System.Drawing.Size(950, 153);
            this.gridMonitoramento.TabIndex = 30;
            this.gridMonitoramento.CellClick += new DataGridViewCellEventHandler(this.gridMonitoramento_CellClick);
            // 
            // Codigo
            // 
            this.Codigo.HeaderText = "Código";
            this.Codigo.MinimumWidth = 6;
            this.Codigo.Name = "Codigo";
            this.Codigo.ReadOnly = true;
            this.Codigo.Resizable = DataGridViewTriState.False;
            this.Codigo.Width = 45;
            // 
            // Descricao
            // 
            this.Descricao.HeaderText = "Descrição";
            this.Descricao.MinimumWidth = 6;
            this.Descricao.Name = "Descricao";
            this.Descricao.ReadOnly = true;
            this.Descricao.Resizable = DataGridViewTriState.False;
            this.Descricao.Width = 300;
            // 
            // DataProximoProcessamento
            // 
            style1.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.DataProximoProcessamento.DefaultCellStyle = style1;
            this.DataProximoProcessamento.HeaderText = "Data Proxima Execução";
            this.DataProximoProcessamento.MinimumWidth = 90;
            this.DataProximoProcessamento.Name = "DataProximoProcessamento";
            this.DataProximoProcessamento.ReadOnly = true;
            this.DataProximoProcessamento.Resizable = DataGridViewTriState.False;
            this.DataProximoProcessamento.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.DataProximoProcessamento.Width = 90;
            // 
            // HoraProximaExecucao
            // 
            style2.Alignment = DataGridViewContentAlignment.MiddleCenter;
            this.HoraProximaExecucao.DefaultCellStyle = style2;
            this.HoraProximaExecucao.HeaderText = "Hora Proxima Execucao";
            this.HoraProximaExecucao.MinimumWidth = 95;
            this.HoraProximaExecucao.Name = "HoraProximaExecucao";
            this.HoraProximaExecucao.ReadOnly = true;
            this.HoraProximaExecucao.Resizable = DataGridViewTriState.False;
            this.HoraProximaExecucao.Width = 95;
            // 
            // Habilitado
            // 
            this.Habilitado.FillWeight = 80F;
            this.Habilitado.HeaderText = "Habilitado";
            this.Habilitado.MinimumWidth = 50;
            this.Habilitado.Name = "Habilitado";
            this.Habilitado.ReadOnly = true;
            this.Habilitado.Resizable = DataGridViewTriState.False;
            this.Habilitado.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.Habilitado.Width = 60;
            // 
            // Running
            // 
            this.Running.FillWeight = 80F;
            this.Running.HeaderText = "Em Execução";
            this.Running.MinimumWidth = 50;
            this.Running.Name = "Running";
            this.Running.ReadOnly = true;
            this.Running.Resizable = DataGridViewTriState.False;
            this.Running.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.Running.Width = 80;
            // 
            // PossuiErro
            // 
            this.PossuiErro.FillWeight = 80F;
            this.PossuiErro.HeaderText = "Possui Erro";
            this.PossuiErro.MinimumWidth = 50;
            this.PossuiErro.Name = "PossuiErro";
            this.PossuiErro.ReadOnly = true;
            this.PossuiErro.Resizable = DataGridViewTriState.False;
            this.PossuiErro.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.PossuiErro.Width = 70;
            // 
            // DescricaoErro
            // 
            this.DescricaoErro.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            this.DescricaoErro.HeaderText = "Descrição Erro";
            this.DescricaoErro.MinimumWidth = 6;
            this.DescricaoErro.Name = "DescricaoErro";
            this.DescricaoErro.ReadOnly = true;
            this.DescricaoErro.Resizable = DataGridViewTriState.False;
            this.DescricaoErro.SortMode = DataGridViewColumnSortMode.NotSortable;
            this.DescricaoErro.Visible = false;
            // 
            // Copiar
            // 
            this.Copiar.HeaderText = "Copiar";
            this.Copiar.Image = global::LinearMonitorUI.Properties.Resources.copiar2;
            this.Copiar.ImageLayout = DataGridViewImageCellLayout.Zoom;
            this.Copiar.MinimumWidth = 40;
            this.Copiar.Name = "Copiar";
            this.Copiar.Resizable = DataGridViewTriState.False;
            this.Copiar.Visible = false;
            this.Copiar.Width = 40;
            // 
            // groupDescricaoErro
            // 
            this.groupDescricaoErro.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.groupDescricaoErro.AutoSize = true;
            this.groupDescricaoErro.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.groupDescricaoErro.Controls.Add(this.lblCopiar);
            this.groupDescricaoErro.Controls.Add(this.txtDescricaoErro);
            this.groupDescricaoErro.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.groupDescricaoErro.ForeColor = System.Drawing.Color.Blue;
            this.groupDescricaoErro.Location = new System.Drawing.Point(4, 459);
            this.groupDescricaoErro.Margin = new Padding(4);
            this.groupDescricaoErro.Name = "groupDescricaoErro";
            this.groupDescricaoErro.Padding = new Padding(4);
            this.groupDescricaoErro.Size = new System.Drawing.Size(950, 178);
            this.groupDescricaoErro.TabIndex = 31;
            this.groupDescricaoErro.TabStop = false;
            this.groupDescricaoErro.Text = " Mensagem de Erro registrada ";
            // 
            // lblCopiar
            // 
            this.lblCopiar.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.lblCopiar.AutoSize = true;
            this.lblCopiar.Font = new Font("Microsoft Sans Serif", (float)7F, FontStyle.Underline, GraphicsUnit.Point, ((byte)(0)));
            this.lblCopiar.ForeColor = System.Drawing.Color.Blue;
            this.lblCopiar.Location = new System.Drawing.Point(775, 11);
            this.lblCopiar.Margin = new Padding(4, 0, 4, 0);
            this.lblCopiar.Name = "lblCopiar";
            this.lblCopiar.Size = new System.Drawing.Size(152, 15);
            this.lblCopiar.TabIndex = 1;
            this.lblCopiar.Text = "Copiar Mensagem de Erro";
            this.lblCopiar.Click += new EventHandler(this.lblCopiar_Click);
            // 
            // txtDescricaoErro
            // 
            this.txtDescricaoErro.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.txtDescricaoErro.Location = new System.Drawing.Point(9, 32);
            this.txtDescricaoErro.Margin = new Padding(4);
            this.txtDescricaoErro.Multiline = true;
            this.txtDescricaoErro.Name = "txtDescricaoErro";
            this.txtDescricaoErro.ReadOnly = true;
            this.txtDescricaoErro.ScrollBars = ScrollBars.Vertical;
            this.txtDescricaoErro.Size = new System.Drawing.Size(932, 136);
            this.txtDescricaoErro.TabIndex = 0;
            // 
            // tableLayoutPanel3
            // 
            this.tableLayoutPanel3.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel3.ColumnCount = 1;
            this.tableLayoutPanel3.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel3.Controls.Add(this.fraEnvioVendas, 0, 2);
            this.tableLayoutPanel3.Controls.Add(this.grdAcompanhamento, 0, 3);
            this.tableLayoutPanel3.Controls.Add(this.tableLayoutPanel2, 0, 0);
            this.tableLayoutPanel3.Controls.Add(this.tableLayoutPanel4, 0, 1);
            this.tableLayoutPanel3.Location = new System.Drawing.Point(4, 4);
            this.tableLayoutPanel3.Margin = new Padding(4);
            this.tableLayoutPanel3.Name = "tableLayoutPanel3";
            this.tableLayoutPanel3.RowCount = 4;
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle(SizeType.Absolute, 123F));
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle(SizeType.Absolute, 49F));
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle(SizeType.Absolute, 111F));
            this.tableLayoutPanel3.RowStyles.Add(new RowStyle());
            this.tableLayoutPanel3.Size = new System.Drawing.Size(691, 904);
            this.tableLayoutPanel3.TabIndex = 2;
            // 
            // fraEnvioVendas
            // 
            this.fraEnvioVendas.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.fraEnvioVendas.AutoSize = true;
            this.fraEnvioVendas.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.fraEnvioVendas.Controls.Add(this.btnVendasErro);
            this.fraEnvioVendas.Controls.Add(this.btnAtualizarTela);
            this.fraEnvioVendas.Controls.Add(this.label3);
            this.fraEnvioVendas.Controls.Add(this.btnEnviarVendas);
            this.fraEnvioVendas.Controls.Add(this.lblEnvioVendasAte);
            this.fraEnvioVendas.Controls.Add(this.lblEnvioVendasDe);
            this.fraEnvioVendas.Controls.Add(this.txtDataEnvioVendasAte);
            this.fraEnvioVendas.Controls.Add(this.txtDataEnvioVendasDe);
            this.fraEnvioVendas.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.fraEnvioVendas.ForeColor = System.Drawing.Color.Blue;
            this.fraEnvioVendas.Location = new System.Drawing.Point(3, 174);
            this.fraEnvioVendas.Margin = new Padding(3, 2, 3, 2);
            this.fraEnvioVendas.Name = "fraEnvioVendas";
            this.fraEnvioVendas.Padding = new Padding(3, 2, 3, 2);
            this.fraEnvioVendas.Size = new System.Drawing.Size(685, 107);
            this.fraEnvioVendas.TabIndex = 5;
            this.fraEnvioVendas.TabStop = false;
            this.fraEnvioVendas.Text = " Reenvio de Vendas e Fechamentos por Período ";
            // 
            // btnVendasErro
            // 
            this.btnVendasErro.Enabled = false;
            this.btnVendasErro.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.btnVendasErro.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnVendasErro.Location = new System.Drawing.Point(451, 69);
            this.btnVendasErro.Margin = new Padding(3, 2, 3, 2);
            this.btnVendasErro.Name = "btnVendasErro";
            this.btnVendasErro.Size = new System.Drawing.Size(163, 31);
            this.btnVendasErro.TabIndex = 11;
            this.btnVendasErro.Text = "Vendas com Erro";
            this.btnVendasErro.UseVisualStyleBackColor = true;
            this.btnVendasErro.Click += new EventHandler(this.btnVendasErro_Click);
            // 
            // btnAtualizarTela
            // 
            this.btnAtualizarTela.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.btnAtualizarTela.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnAtualizarTela.Location = new System.Drawing.Point(283, 69);
            this.btnAtualizarTela.Margin = new Padding(3, 2, 3, 2);
            this.btnAtualizarTela.Name = "btnAtualizarTela";
            this.btnAtualizarTela.Size = new System.Drawing.Size(163, 31);
            this.btnAtualizarTela.TabIndex = 10;
            this.btnAtualizarTela.Text = "Atualizar tela agora";
            this.btnAtualizarTela.UseVisualStyleBackColor = true;
            this.btnAtualizarTela.Click += new EventHandler(this.btnAtualizarTela_Click);
            // 
            // label3
            // 
            this.label3.Font = new Font("Microsoft Sans Serif", (float)8F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.label3.ForeColor = System.Drawing.Color.Red;
            this.label3.Location = new System.Drawing.Point(11, 76);
            this.label3.Margin = new Padding(4, 0, 4, 0);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(252, 23);
            this.label3.TabIndex = 9;
            this.label3.Text = "A tela será atualizada em 0 segundos";
            // 
            // btnEnviarVendas
            // 
            this.btnEnviarVendas.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.btnEnviarVendas.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnEnviarVendas.Location = new System.Drawing.Point(283, 36);
            this.btnEnviarVendas.Margin = new Padding(3, 2, 3, 2);
            this.btnEnviarVendas.Name = "btnEnviarVendas";
            this.btnEnviarVendas.Size = new System.Drawing.Size(163, 31);
            this.btnEnviarVendas.TabIndex = 8;
            this.btnEnviarVendas.Text = "Reenviar Vendas";
            this.btnEnviarVendas.UseVisualStyleBackColor = true;
            this.btnEnviarVendas.Click += new EventHandler(this.btnEnviarVendas_Click);
            // 
            // lblEnvioVendasAte
            // 
            this.lblEnvioVendasAte.AutoSize = true;
            this.lblEnvioVendasAte.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblEnvioVendasAte.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblEnvioVendasAte.Location = new System.Drawing.Point(141, 23);
            this.lblEnvioVendasAte.Name = "lblEnvioVendasAte";
            this.lblEnvioVendasAte.Size = new System.Drawing.Size(29, 17);
            this.lblEnvioVendasAte.TabIndex = 3;
            this.lblEnvioVendasAte.Text = "Até";
            // 
            // lblEnvioVendasDe
            // 
            this.lblEnvioVendasDe.AutoSize = true;
            this.lblEnvioVendasDe.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblEnvioVendasDe.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblEnvioVendasDe.Location = new System.Drawing.Point(11, 23);
            this.lblEnvioVendasDe.Name = "lblEnvioVendasDe";
            this.lblEnvioVendasDe.Size = new System.Drawing.Size(26, 17);
            this.lblEnvioVendasDe.TabIndex = 2;
            this.lblEnvioVendasDe.Text = "De";
            // 
            // txtDataEnvioVendasAte
            // 
            this.txtDataEnvioVendasAte.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.txtDataEnvioVendasAte.Format = DateTimePickerFormat.Short;
            this.txtDataEnvioVendasAte.Location = new System.Drawing.Point(145, 42);
            this.txtDataEnvioVendasAte.Margin = new Padding(3, 2, 3, 2);
            this.txtDataEnvioVendasAte.Name = "txtDataEnvioVendasAte";
            this.txtDataEnvioVendasAte.Size = new System.Drawing.Size(119, 23);
            this.txtDataEnvioVendasAte.TabIndex = 5;
            // 
            // txtDataEnvioVendasDe
            // 
            this.txtDataEnvioVendasDe.Font = new Font("Microsoft Sans Serif", (float)8.25F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.txtDataEnvioVendasDe.Format = DateTimePickerFormat.Short;
            this.txtDataEnvioVendasDe.Location = new System.Drawing.Point(13, 42);
            this.txtDataEnvioVendasDe.Margin = new Padding(3, 2, 3, 2);
            this.txtDataEnvioVendasDe.Name = "txtDataEnvioVendasDe";
            this.txtDataEnvioVendasDe.Size = new System.Drawing.Size(119, 23);
            this.txtDataEnvioVendasDe.TabIndex = 4;
            // 
            // grdAcompanhamento
            // 
            this.grdAcompanhamento.AllowUserToAddRows = false;
            this.grdAcompanhamento.AllowUserToDeleteRows = false;
            this.grdAcompanhamento.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.grdAcompanhamento.BorderStyle = BorderStyle.None;
            this.grdAcompanhamento.CausesValidation = false;
            this.grdAcompanhamento.CellBorderStyle = DataGridViewCellBorderStyle.None;
            this.grdAcompanhamento.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            this.grdAcompanhamento.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.grdAcompanhamento.EditMode = DataGridViewEditMode.EditOnEnter;
            this.grdAcompanhamento.Location = new System.Drawing.Point(4, 287);
            this.grdAcompanhamento.Margin = new Padding(4);
            this.grdAcompanhamento.Name = "grdAcompanhamento";
            this.grdAcompanhamento.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None;
            this.grdAcompanhamento.RowHeadersVisible = false;
            this.grdAcompanhamento.RowHeadersWidth = 51;
            this.grdAcompanhamento.Size = new System.Drawing.Size(683, 614);
            this.grdAcompanhamento.TabIndex = 3;
            // 
            // tableLayoutPanel2
            // 
            this.tableLayoutPanel2.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel2.ColumnCount = 3;
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel2.Controls.Add(this.fraFechamentoPendente, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.fraVendasPendentes, 0, 0);
            this.tableLayoutPanel2.Controls.Add(this.fraVendasErro, 0, 0);
            this.tableLayoutPanel2.Location = new System.Drawing.Point(4, 4);
            this.tableLayoutPanel2.Margin = new Padding(4);
            this.tableLayoutPanel2.Name = "tableLayoutPanel2";
            this.tableLayoutPanel2.RowCount = 1;
            this.tableLayoutPanel2.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel2.Size = new System.Drawing.Size(683, 113);
            this.tableLayoutPanel2.TabIndex = 2;
            // 
            // fraFechamentoPendente
            // 
            this.fraFechamentoPendente.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.fraFechamentoPendente.Controls.Add(this.lblFechamentoPendente);
            this.fraFechamentoPendente.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.fraFechamentoPendente.ForeColor = System.Drawing.Color.Blue;
            this.fraFechamentoPendente.Location = new System.Drawing.Point(458, 4);
            this.fraFechamentoPendente.Margin = new Padding(4);
            this.fraFechamentoPendente.Name = "fraFechamentoPendente";
            this.fraFechamentoPendente.Padding = new Padding(4);
            this.fraFechamentoPendente.Size = new System.Drawing.Size(221, 105);
            this.fraFechamentoPendente.TabIndex = 5;
            this.fraFechamentoPendente.TabStop = false;
            this.fraFechamentoPendente.Text = " Fechamento Pendente ";
            // 
            // lblFechamentoPendente
            // 
            this.lblFechamentoPendente.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblFechamentoPendente.BackColor = System.Drawing.Color.Transparent;
            this.lblFechamentoPendente.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblFechamentoPendente.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblFechamentoPendente.Location = new System.Drawing.Point(12, 43);
            this.lblFechamentoPendente.Margin = new Padding(4, 0, 4, 0);
            this.lblFechamentoPendente.Name = "lblFechamentoPendente";
            this.lblFechamentoPendente.Size = new System.Drawing.Size(207, 51);
            this.lblFechamentoPendente.TabIndex = 2;
            this.lblFechamentoPendente.Text = "0";
            this.lblFechamentoPendente.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // fraVendasPendentes
            // 
            this.fraVendasPendentes.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.fraVendasPendentes.Controls.Add(this.lblVendaPendente);
            this.fraVendasPendentes.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.fraVendasPendentes.ForeColor = System.Drawing.Color.Blue;
            this.fraVendasPendentes.Location = new System.Drawing.Point(231, 4);
            this.fraVendasPendentes.Margin = new Padding(4);
            this.fraVendasPendentes.Name = "fraVendasPendentes";
            this.fraVendasPendentes.Padding = new Padding(4);
            this.fraVendasPendentes.Size = new System.Drawing.Size(219, 105);
            this.fraVendasPendentes.TabIndex = 4;
            this.fraVendasPendentes.TabStop = false;
            this.fraVendasPendentes.Text = " Vendas Pendentes";
            // 
            // lblVendaPendente
            // 
            this.lblVendaPendente.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblVendaPendente.BackColor = System.Drawing.Color.Transparent;
            this.lblVendaPendente.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblVendaPendente.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblVendaPendente.Location = new System.Drawing.Point(12, 43);
            this.lblVendaPendente.Margin = new Padding(4, 0, 4, 0);
            this.lblVendaPendente.Name = "lblVendaPendente";
            this.lblVendaPendente.Size = new System.Drawing.Size(207, 51);
            this.lblVendaPendente.TabIndex = 2;
            this.lblVendaPendente.Text = "0";
            this.lblVendaPendente.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // fraVendasErro
            // 
            this.fraVendasErro.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.fraVendasErro.Controls.Add(this.lblVendaErro);
            this.fraVendasErro.Font = new Font("Microsoft Sans Serif", (float)9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.fraVendasErro.ForeColor = System.Drawing.Color.Blue;
            this.fraVendasErro.Location = new System.Drawing.Point(4, 4);
            this.fraVendasErro.Margin = new Padding(4);
            this.fraVendasErro.Name = "fraVendasErro";
            this.fraVendasErro.Padding = new Padding(4);
            this.fraVendasErro.Size = new System.Drawing.Size(219, 105);
            this.fraVendasErro.TabIndex = 3;
            this.fraVendasErro.TabStop = false;
            this.fraVendasErro.Text = " Vendas com Erro ";
            // 
            // lblVendaErro
            // 
            this.lblVendaErro.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.lblVendaErro.BackColor = System.Drawing.Color.Transparent;
            this.lblVendaErro.Font = new Font("Microsoft Sans Serif", (float)22F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.lblVendaErro.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblVendaErro.Location = new System.Drawing.Point(5, 43);
            this.lblVendaErro.Margin = new Padding(4, 0, 4, 0);
            this.lblVendaErro.Name = "lblVendaErro";
            this.lblVendaErro.Size = new System.Drawing.Size(207, 51);
            this.lblVendaErro.TabIndex = 2;
            this.lblVendaErro.Text = "0";
            this.lblVendaErro.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // tableLayoutPanel4
            // 
            this.tableLayoutPanel4.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.tableLayoutPanel4.ColumnCount = 3;
            this.tableLayoutPanel4.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel4.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel4.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 33.33333F));
            this.tableLayoutPanel4.Controls.Add(this.btnTransmitirFechamentos, 0, 0);
            this.tableLayoutPanel4.Controls.Add(this.btnTransmitirVendas, 0, 0);
            this.tableLayoutPanel4.Controls.Add(this.bntBaixaPromocoes, 0, 0);
            this.tableLayoutPanel4.Location = new System.Drawing.Point(4, 127);
            this.tableLayoutPanel4.Margin = new Padding(4);
            this.tableLayoutPanel4.Name = "tableLayoutPanel4";
            this.tableLayoutPanel4.RowCount = 1;
            this.tableLayoutPanel4.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.tableLayoutPanel4.Size = new System.Drawing.Size(683, 41);
            this.tableLayoutPanel4.TabIndex = 8;
            // 
            // btnTransmitirFechamentos
            // 
            this.btnTransmitirFechamentos.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.btnTransmitirFechamentos.Location = new System.Drawing.Point(458, 4);
            this.btnTransmitirFechamentos.Margin = new Padding(4);
            this.btnTransmitirFechamentos.Name = "btnTransmitirFechamentos";
            this.btnTransmitirFechamentos.Size = new System.Drawing.Size(221, 33);
            this.btnTransmitirFechamentos.TabIndex = 2;
            this.btnTransmitirFechamentos.TabStop = false;
            this.btnTransmitirFechamentos.Text = "22 - Transmitir Fechamentos";
            this.btnTransmitirFechamentos.UseVisualStyleBackColor = true;
            this.btnTransmitirFechamentos.Click += new EventHandler(this.btnTransmitirFechamentos_Click);
            // 
            // btnTransmitirVendas
            // 
            this.btnTransmitirVendas.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.btnTransmitirVendas.Location = new System.Drawing.Point(231, 4);
            this.btnTransmitirVendas.Margin = new Padding(4);
            this.btnTransmitirVendas.Name = "btnTransmitirVendas";
            this.btnTransmitirVendas.Size = new System.Drawing.Size(219, 33);
            this.btnTransmitirVendas.TabIndex = 1;
            this.btnTransmitirVendas.TabStop = false;
            this.btnTransmitirVendas.Text = "21 - Transmitir Vendas";
            this.btnTransmitirVendas.UseVisualStyleBackColor = true;
            this.btnTransmitirVendas.Click += new EventHandler(this.btnTransmitirVendas_Click);
            // 
            // bntBaixaPromocoes
            // 
            this.bntBaixaPromocoes.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right)));
            this.bntBaixaPromocoes.Location = new System.Drawing.Point(4, 4);
            this.bntBaixaPromocoes.Margin = new Padding(4);
            this.bntBaixaPromocoes.Name = "bntBaixaPromocoes";
            this.bntBaixaPromocoes.Size = new System.Drawing.Size(219, 33);
            this.bntBaixaPromocoes.TabIndex = 0;
            this.bntBaixaPromocoes.TabStop = false;
            this.bntBaixaPromocoes.Text = "20 - Sincronizar Promoções";
            this.bntBaixaPromocoes.UseVisualStyleBackColor = true;
            this.bntBaixaPromocoes.Click += new EventHandler(this.bntBaixaPromocoes_Click);
            // 
            // timerAtualiza
            // 
            this.timerAtualiza.Enabled = true;
            this.timerAtualiza.Interval = 1000;
            this.timerAtualiza.Tick += new EventHandler(this.timerAtualiza_Tick);
            // 
            // dataGridViewImageColumn1
            // 
            this.dataGridViewImageColumn1.HeaderText = "Copiar";
            this.dataGridViewImageColumn1.Image = global::LinearMonitorUI.Properties.Resources.copiar2;
            this.dataGridViewImageColumn1.ImageLayout = DataGridViewImageCellLayout.Zoom;
            this.dataGridViewImageColumn1.MinimumWidth = 40;
            this.dataGridViewImageColumn1.Name = "dataGridViewImageColumn1";
            this.dataGridViewImageColumn1.Resizable = DataGridViewTriState.False;
            this.dataGridViewImageColumn1.Visible = false;
            this.dataGridViewImageColumn1.Width = 40;
            // 
            // lblVesaoLM
            // 
            this.lblVesaoLM.Font = new Font("Malgun Gothic", (float)9F, FontStyle.Bold, GraphicsUnit.Point, ((byte)(0)));
            this.lblVesaoLM.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblVesaoLM.Location = new System.Drawing.Point(4, 641);
            this.lblVesaoLM.Margin = new Padding(4, 0, 4, 0);
            this.lblVesaoLM.Name = "lblVesaoLM";
            this.lblVesaoLM.Size = new System.Drawing.Size(941, 33);
            this.lblVesaoLM.TabIndex = 34;
            this.lblVesaoLM.Text = "Versão LinearMonitor:";
            this.lblVesaoLM.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // PainelScanntech
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1680, 922);
            this.Controls.Add(this.tableLayoutPanel1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new Padding(4);
            this.Name = "PainelScanntech";
            this.Text = "Painel de Controle Scanntech";
            this.WindowState = FormWindowState.Maximized;
            this.Load += new EventHandler(this.PainelScanntech_Load);
            this.KeyDown += new KeyEventHandler(this.PainelScanntech_KeyDown);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.tableLayoutPanel6.ResumeLayout(false);
            this.tableLayoutPanel6.PerformLayout();
            this.grupoEstadoAtualWsLinear.ResumeLayout(false);
            ((ISupportInitialize)this.picWsLinearEmExecucao).EndInit();
            ((ISupportInitialize)this.picWsLinearParado).EndInit();
            this.tableLayoutPanel7.ResumeLayout(false);
            this.groupBox1.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            this.groupBox3.ResumeLayout(false);
            ((ISupportInitialize)this.gridMonitoramento).EndInit();
            this.groupDescricaoErro.ResumeLayout(false);
            this.groupDescricaoErro.PerformLayout();
            this.tableLayoutPanel3.ResumeLayout(false);
            this.tableLayoutPanel3.PerformLayout();
            this.fraEnvioVendas.ResumeLayout(false);
            this.fraEnvioVendas.PerformLayout();
            ((ISupportInitialize)this.grdAcompanhamento).EndInit();
            this.tableLayoutPanel2.ResumeLayout(false);
            this.fraFechamentoPendente.ResumeLayout(false);
            this.fraVendasPendentes.ResumeLayout(false);
            this.fraVendasErro.ResumeLayout(false);
            this.tableLayoutPanel4.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// The member order must match the column order built in
        /// ConfigurarGridFechamentoDiarioErros.
        /// </summary>
        private enum ColgrdAcompanhamento
        {
            /// <summary>
            /// Index 0, the hidden "Sel" checkbox column. No loader writes it.
            /// </summary>
            Selecionar,
            /// <summary>
            /// Index 1, the sale date as dd/MM/yyyy text.
            /// </summary>
            DataVenda,
            Caixa,
            /// <summary>
            /// Index 3, the company code padded to three digits.
            /// </summary>
            Empresa,
            /// <summary>
            /// Index 4, the sales-transmitted count. It is never tinted.
            /// </summary>
            QtdeVendasTransmitidas,
            /// <summary>
            /// Index 5, the sales-pending count. It is tinted when not zero.
            /// </summary>
            QtdeVendasPendentes,
            QtdeVendasErros,
            /// <summary>
            /// Index 7, the closings-transmitted count. It is never tinted.
            /// </summary>
            FechTransmitidos,
            FechPendentes,
            /// <summary>
            /// Index 9, the last column, holding closing errors. It is tinted when not zero.
            /// </summary>
            FechErros
        }

        /// <summary>
        /// The member order must match the gridMonitoramento column order set in
        /// InitializeComponent.
        /// </summary>
        private enum ColGridMonitoramento
        {
            /// <summary>
            /// Index 0, the job id padded to three digits.
            /// </summary>
            Codigo,
            Descricao,
            /// <summary>
            /// Index 2, the next-run date. Index 3 holds the next-run time.
            /// </summary>
            Data,
            Hora,
            Habilitado,
            /// <summary>
            /// Index 5, which the designer column named Running fills. It is set to "SIM" while the
            /// job runs.
            /// </summary>
            EmExecucao,
            PossuiErro,
            /// <summary>
            /// Index 7, the hidden column whose text the error box shows.
            /// </summary>
            DescricaoErro,
            /// <summary>
            /// Index 8, the hidden image column. CarregaGridMonitoramento never writes its cells.
            /// </summary>
            Copiar
        }
    }
}
