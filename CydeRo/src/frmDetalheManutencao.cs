/*
 * Shows the rows returned for one branch, month, year and type in a paged grid. Load writes the
 * header text, fills the filter combos from the properties, then runs a first query that uses the
 * constructor's Codigo and TabDivergNfceRv. Pesquisar validates the filters, rebuilds
 * TabDivergNfceRv through ProcessaDivergenciaNfceRv and queries again with code -1. Each query
 * stores every row in dtPages and splits it into page ranges in paginacao. ProcessarPagina copies
 * the range at index PosAtual into a new table, records it in dtGrid and fills the grid on a
 * worker task. The four navigation buttons only move PosAtual and call ProcessarPagina again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;

namespace CydeRo
{
    public partial class frmDetalheManutencao : Form
    {
        #region Properties
        /// <summary>
        /// Filter values. The constructor sets them and DadosOcorrencia and CarregarComponentes
        /// read them. Every query in CarregaGridAsync overwrites them from the filter controls, so
        /// after a search they hold the last filters used.
        /// </summary>
        public int Codigo { get; set; }
        public int TipoOcorrencia { get; set; }
        public int Ano { get; set; }
        public int Mes { get; set; }
        public int Filial { get; set; }
        public string TabDivergNfceRv { get; set; }
        #endregion

        /// <summary>
        /// dtPages holds every row of the last query and dtGrid the table of the page being shown.
        /// PosAtual is the zero-based index of the current page in paginacao. PosIni and PosFim are
        /// scratch positions used while building and copying pages. qtdLinhaMax is the page size
        /// and qtdRegs the total row count.
        /// </summary>
        private DataTable dtPages;
        private DataTable dtGrid;
        private int PosIni = 0;
        private int PosFim = 0;
        private int PosAtual = 0;
        private int qtdLinhaMax = 0;
        private int qtdRegs = 0;
        List<Paginacao> paginacao = new List<Paginacao>();

        #region Instancia
        /// <summary>
        /// With this constructor all properties stay 0 or null, so Load selects the entry Posiciona
        /// returns for 0 in the branch and type combos, the current month and the current year.
        /// </summary>
        public frmDetalheManutencao()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The values are stored before InitializeComponent, but they are only read when the Load
        /// event runs.
        /// </summary>
        public frmDetalheManutencao(int codigo_, int tipo_, 
            int ano_, int mes_, int filial_, string tabDivergNfceRv_
            )
        {
            Codigo = codigo_;
            TipoOcorrencia = tipo_;
            Ano = ano_;
            Mes = mes_;
            Filial = filial_;
            TabDivergNfceRv = tabDivergNfceRv_;

            InitializeComponent();
        }
        #endregion

        #region Methods

        /// <summary>
        /// Builds the tab-separated header shown in lblDados, adding a part only for a value that
        /// is set. Branch 0 is included because the test is greater than -1. For example, Filial =
        /// 3, Mes = 5 and the other values 0 give "\t Empresa: 3 \t Mês: " followed by the fifth
        /// month name of the current culture in upper case.
        /// </summary>
        private string DadosOcorrencia()
        {
            string dados = "";
            if (Filial > -1)
                dados += string.Format("\t Empresa: {0} ", Filial);
            if (Mes > 0)
                dados += "\t Mês: " + System.Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(Mes).ToUpper();
            if (Ano > 0)
                dados += string.Format("\t Ano: {0} ", Ano);
            if (Codigo > 0)
                dados += string.Format("\t Código: {0}", Codigo);
            // A type of 0 adds nothing. Any value outside the four enum members is shown as not
            // identified.
            if (TipoOcorrencia > 0)
            {
                switch (TipoOcorrencia)
                {
                    case ((int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.pendente):
                        dados += "\t Tipo: Pendentes";
                        break;
                    case ((int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.rejeitado):
                        dados += "\t Tipo: Rejeitados";
                        break;
                    case ((int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.contingencia):
                        dados += "\t Tipo: Contigência";
                        break;
                    case ((int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.ivergNfceRv):
                        dados += "\t Tipo: Diverg. NFCe x RV";
                        break;
                    default:
                        dados += "\t Tipo: Não Identificado";
                        break;
                }
            }
            return dados;
        }

        /// <summary>
        /// The header is built from the constructor values before CarregarComponentes runs.
        /// CarregaGridAsync reads the selected combo items, so it must run after the combos are
        /// filled.
        /// </summary>
        private void frmDetalheManutencao_Load(object sender, EventArgs e)
        {
            lblDados.Text = DadosOcorrencia();

            CarregarComponentes();
#pragma warning disable CS4014
            // The returned Task is not awaited. CarregaGridAsync contains no await, so it runs to
            // the end on the UI thread anyway, and only the row filling started by ProcessarPagina
            // continues later.
            this.CarregaGridAsync(true);
#pragma warning restore CS4014
        }

        /// <summary> 
        /// Carrega informções do Grid de forma assíncrona  
        /// </summary>
        private async Task CarregaGridAsync(bool load)
        {
            // Reads the filters, runs the query, builds the page table and shows the first page.
            // Any exception is logged and nothing is rethrown.
            try
            {
                clsGeralPainel.MensagemAguarde(this, "Aguarde, pesquisando...");

                int TotalPages = 0;

                // An empty page-size box falls back to 25 rows.
                if (String.IsNullOrEmpty(txtQtdeRegistros.Text))
                    txtQtdeRegistros.Text = "25";

                qtdLinhaMax = Convert.ToInt32(txtQtdeRegistros.Text);
                paginacao.Clear();
                PosAtual = 0;
                // PosFim starts at the last index of the first page. For example, a page size of
                // 25 gives 24.
                PosFim = qtdLinhaMax - 1;

                // Each cast assumes an item is selected in the combo. A missing selection lands in
                // the catch and is only logged.
                Filial = Convert.ToInt32(((ClsItemData)cboFilial.SelectedItem).Valor);
                Mes = Convert.ToInt32(((ClsItemData)cboPeriodo.SelectedItem).Valor);
                Ano = Convert.ToInt32(txtAno.Text);
                TipoOcorrencia = Convert.ToInt32(((ClsItemData)cboTipo.SelectedItem).Valor);

                string query = "";
                // A search from the button regenerates the divergence table for the chosen filters
                // and passes -1 instead of Codigo. The first load keeps the code and table
                // received in the constructor.
                if (!load)
                {
                    TabDivergNfceRv = clsAvisoManutencoesNFCe.ProcessaDivergenciaNfceRv(
                        Filial, Ano.ToString(), Mes,
                        "Detalhamento Manutenção"
                        );

                    query = clsAvisoManutencoesNFCe.RetornaConsultaProcessamentos(
                        Filial, Ano.ToString(), Mes, TipoOcorrencia, -1, TabDivergNfceRv);
                }
                else
                {
                    query = clsAvisoManutencoesNFCe.RetornaConsultaProcessamentos(
                        Filial, Ano.ToString(), Mes, TipoOcorrencia, Codigo, TabDivergNfceRv);
                }

                dtPages = BaseModel.ExecutaQueryDT(query);

                // Repaints the form before the wait message changes.
                this.Refresh();

                clsGeralPainel.MensagemAguarde(this, "Aguarde, atualizando registros...");

                if (dtPages != null)
                {
                    qtdRegs = dtPages.Rows.Count;
                    // Integer division plus one page for a remainder. For example, 60 rows with 25
                    // per page give 2 + 1 = 3 pages.
                    TotalPages = qtdRegs / qtdLinhaMax;

                    if ((qtdRegs % qtdLinhaMax) > 0)
                        TotalPages = TotalPages + 1;

                    // controlar apenas quando a qtd de registros é 
                    // menor que a qtd de linhas max
                    if (qtdRegs < qtdLinhaMax)
                        PosFim = qtdRegs - 1;

                    // Walks the pages, taking each start from PosAtual and each end from PosFim,
                    // then moves both forward by one page. Tracing 60 rows with 25 per page gives
                    // 0-24, 25-49 and 50-74. On the last page 74 is past 60, so the end is cut to
                    // 59. With 10 rows PosFim starts at 9, giving a single page of 0-9. With 0
                    // rows there are no pages.
                    for (int i = 1; i <= TotalPages; i++)
                    {
                        Paginacao pagina = new Paginacao();
                        pagina.idPage = i;
                        pagina.PosIni = PosAtual;
                        PosAtual = PosFim + 1;
                        pagina.PosFim = PosFim;
                        PosFim = PosFim + qtdLinhaMax;

                        if (PosFim > qtdRegs)
                        {
                            if (i == TotalPages)
                            {
                                PosFim = qtdRegs - 1;
                                pagina.PosFim = PosFim;
                            }
                        }

                        paginacao.Add(pagina);
                    }

                    // Reset so the first page is the one shown.
                    PosAtual = 0;
                    clsGeralPainel.FecharAguarde = true;
                }
                else
                {
                    clsGeralPainel.FecharAguarde = true;
                }

                ProcessarPagina();
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message} / {ex.StackTrace}", nameof(frmDetalheManutencao),
                    nameof(CarregaGridAsync));
            }
            finally
            {
                clsGeralPainel.FecharAguarde = true;
                // Navigation stays disabled unless the rows fill more than one page. For example,
                // exactly 25 rows with 25 per page leaves it off.
                grbNavegacao.Enabled = dtPages != null && dtPages.Rows.Count > 0
                    && dtPages.Rows.Count > qtdLinhaMax;
            }
        }

        /// <summary>
        /// Método responsável por carregar as informações no Grid 
        /// </summary>
        /// <param name="dt">Argumento do tipo DataTable que representa os registros a
        /// ser carregados em tela</param>
        private bool AtualizaRegistrosGrid(DataTable dt)
        {
            // Runs on a worker task started by ProcessarPagina. It builds one grid row per DataRow
            // and adds each row on the UI thread through Invoke. It returns true when every row is
            // processed, even when dt is null, and false after logging any exception.
            try
            {
                int seq;
                string tipo;

                seq = 0;

                if (dt != null)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        DataGridViewRow linha = new DataGridViewRow();
                        seq += 1;
                        linha.CreateCells(dtgDetalhe);

                        // The numeric status is turned into display text, and the raw value is
                        // also kept in the hidden CodTipo column.
                        switch (Convert.ToInt32(dr["status_arq"]))
                        {
                            case (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.pendente:
                                tipo = "Pendentes";
                                break;
                            case (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.rejeitado:
                                tipo = "Rejeitados";
                                break;
                            case (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.contingencia:
                                tipo = "Contigências";
                                break;
                            case (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.ivergNfceRv:
                                tipo = "Diverg. NFCe x RV";
                                break;
                            default:
                                tipo = "Não Identificado";
                                break;
                        }

                        linha.Cells[dtgDetalhe.Columns["Tipo"].Index].Value = tipo;
                        linha.Cells[dtgDetalhe.Columns["CodTipo"].Index].Value =
                            Convert.ToString(dr["status_arq"]);
                        // Document numbers are padded to 9 digits, so 123 becomes "000000123". RV
                        // numbers are padded to 6 digits.
                        linha.Cells[dtgDetalhe.Columns["NumDoc"].Index].Value =
                            Convert.ToInt32(dr["num_nfce"]).ToString("000000000");
                        linha.Cells[dtgDetalhe.Columns["NumRv"].Index].Value =
                            Convert.ToInt32(dr["rv"]).ToString("000000");
                        linha.Cells[dtgDetalhe.Columns["Data"].Index].Value =
                            Convert.ToDateTime(dr["data"]).Date.ToString("dd/MM/yyyy");
                        linha.Cells[dtgDetalhe.Columns["Caixa"].Index].Value =
                            Convert.ToString(dr["caixa"]);
                        linha.Cells[dtgDetalhe.Columns["Serie"].Index].Value =
                            Convert.ToString(dr["serie"]);
                        linha.Cells[dtgDetalhe.Columns["CodRejeicao"].Index].Value =
                            Convert.ToString(dr["wscstat"]);
                        linha.Cells[dtgDetalhe.Columns["Retorno"].Index].Value =
                            Convert.ToString(dr["wsxmotivo"]);
                        // Amounts use the format "###0.00", so 1234.5 shows as "1234.50" and 0.5
                        // as "0.50", with the decimal separator of the current culture.
                        linha.Cells[dtgDetalhe.Columns["Valor"].Index].Value =
                            Convert.ToDouble(dr["vlrnfce"]).ToString("###0.00");
                        linha.Cells[dtgDetalhe.Columns["TotalItensNFCe"].Index].Value =
                            Convert.ToDouble(dr["totalItensNfce"]).ToString("###0.00");
                        linha.Cells[dtgDetalhe.Columns["TotalRV"].Index].Value =
                            Convert.ToDouble(dr["totalRv"]).ToString("###0.00");
                        linha.Cells[dtgDetalhe.Columns["TotalIcmsNfce"].Index].Value =
                            Convert.ToDouble(dr["totalIcms"]).ToString("###0.00");
                        linha.Cells[dtgDetalhe.Columns["TotalIcmsItens"].Index].Value =
                            Convert.ToDouble(dr["totalIcmsItens"]).ToString("###0.00");

                        // Invoke blocks until the UI thread has run the delegate, so each row is
                        // added before the next one is built.
                        Invoke(new MethodInvoker(() =>
                        {
                            // Rows of a page that is no longer the one shown are dropped.
                            if (!ReferenceEquals(dt, dtGrid))
                                return;
                            dtgDetalhe.Rows.Add(linha);
                            dtgDetalhe.Refresh();
                        }));

                        linha.Dispose();
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message} / {ex.StackTrace}", nameof(frmDetalheManutencao),
                    nameof(AtualizaRegistrosGrid));
                return false;
            }
        }

        /// <summary> 
        /// Método responsável por carregar os componentes na tela 
        /// </summary>
        private void CarregarComponentes()
        {
            // Fills the three filter combos, then selects the entries that match the properties.
            // It is called once, from Load, and only cboFilial is cleared first.
            try
            {
                cboFilial.Items.Clear();
                // Carrega a Propriedade CboFilial 
                List<Empresa> empresas = Empresa.Todos(0);
                foreach (Empresa item in empresas)
                {
                    cboFilial.Items.Add(new ClsItemData(item.Id.ToString(), item.Id));
                }

                string text;
                for (int i = 1; i <= 12; i++)
                {
                    // Each month entry has display text such as "05 - " plus the month name in
                    // upper case, and the month number as its value.
                    text = $"{i:00} - {System.Globalization.DateTimeFormatInfo.CurrentInfo.GetMonthName(i).ToUpper()}";
                    cboPeriodo.Items.Add(new ClsItemData(text, i));
                }

                // cboTipo is sorted in the designer, so the list shows these entries
                // alphabetically, not in the order they are added. Value 0 stands for all types.
                cboTipo.Items.Add(new ClsItemData("Todos", 0));
                cboTipo.Items.Add(new ClsItemData("Contigências", 
                    (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.contingencia));
                cboTipo.Items.Add(new ClsItemData("Diverg. NFCe x RV", 
                    (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.ivergNfceRv));
                cboTipo.Items.Add(new ClsItemData("Pendentes", 
                    (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.pendente));
                cboTipo.Items.Add(new ClsItemData("Rejeitados", 
                    (int)clsAvisoManutencoesNFCe.enPendentesRejeitadosNFCe.rejeitado));

                //posiciona
                cboFilial.SelectedIndex = clsAvisoManutencoesNFCe.Posiciona(cboFilial,
                    Filial > -1 ? Filial : 0);
                cboTipo.SelectedIndex = clsAvisoManutencoesNFCe.Posiciona(cboTipo,
                    TipoOcorrencia > -1 ? TipoOcorrencia : 0);
                cboPeriodo.SelectedIndex = clsAvisoManutencoesNFCe.Posiciona(cboPeriodo,
                    Mes > 0 ? Mes : DateTime.Now.Month);
                txtAno.Text = Ano > 0 ? Ano.ToString() : DateTime.Now.Year.ToString();
                txtQtdeRegistros.Text = "25";
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message} / {ex.StackTrace}", nameof(frmDetalheManutencao),
                    nameof(CarregarComponentes));
            }
        }

        /// <summary> 
        /// Método responsável por carregar os registros em todas as combinações de tela 
        /// </summary>
        private async void ProcessarPagina()
        {
            // Clears the grid, shows the page counter as current page / total, and fills the grid
            // from the page at PosAtual. With no pages it hands over the whole of dtPages. As an
            // async void method it returns to its caller at the first await, before the rows
            // appear.
            try
            {
                dtgDetalhe.Rows.Clear();
                bool ret = false;
                lblPages.Text = (PosAtual + 1).ToString() + "/" + paginacao.Count.ToString();

                if (paginacao.Count > 0)
                {
                    // Clone copies only the column schema, so the page table starts empty and
                    // receives copies of rows from PosIni to PosFim of the current page.
                    DataTable dtPage = dtPages.Clone(); // CLONE
                    PosIni = paginacao[PosAtual].PosIni;

                    // atualiza apenas dados na página corrente
                    for (; PosIni <= paginacao[PosAtual].PosFim; PosIni++)
                    {
                        DataRow dr = dtPage.NewRow();
                        DataRow sourceRow = dtPages.Rows[PosIni];
                        dr.ItemArray = sourceRow.ItemArray;
                        dtPage.Rows.Add(dr);
                    }
                    // dtGrid is set before the worker starts. The check inside
                    // AtualizaRegistrosGrid then drops rows from an earlier page that is still
                    // being filled.
                    dtGrid = dtPage;
                    ret = await Task.Run(() => AtualizaRegistrosGrid(dtPage));
                }
                else
                {
                    // atualiza todos os dados
                    dtGrid = dtPages;
                    ret = await Task.Run(() => AtualizaRegistrosGrid(dtPages));
                }

                // Runs after the grid is filled and shows the total of all pages, padded to 9
                // digits, so 60 rows show as "000000060".
                lblCont.Text = "Registros Encontrados: " + dtPages.Rows.Count.ToString("000000000") + " ";
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao processar paginação: {ex.Message} / {ex.StackTrace}",
                    nameof(frmDetalheManutencao), nameof(ProcessarPagina));
            }
        }

        /// <summary> 
        /// Método responsável pelo clique do Botão btnPesquisar 
        /// </summary>
        /// <param name="sender">Argumento do tipo Object</param>
        /// <param name="e">Argumento do tipo EventArgs</param>
        private void btnPesquisar_Click(object sender, EventArgs e)
        {
            try
            {
                // The grid is reloaded only when every filter passes validation.
                if (ConsisteCampos())
                {
                    lblDados.Text = "";
                    this.CarregaGridAsync(false);
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message} / {ex.StackTrace}", nameof(frmDetalheManutencao),
                    nameof(btnPesquisar_Click));
            }
        }

        /// <summary> 
        /// Método responsável pela consistência dos campos 
        /// </summary>
        /// <returns>Variável do tipo bool que representa se os campos passaram pela consistência ou não</returns>
        private bool ConsisteCampos()
        {
            try
            {
                // Fields are checked in screen order. The first failure shows a message, focuses
                // that field and returns false. The year must have exactly four characters, so
                // "24" is rejected.
                if (txtAno.Text == "")
                {
                    MessageBox.Show("Digite o Ano.", this.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information);
                    txtAno.Focus();
                    return false;
                }
                else if (txtAno.TextLength != 4)
                {
                    MessageBox.Show($"Ano deve estar no formato YYYY. Exemplo: {DateTime.Now.Year}",
                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    txtAno.Focus();
                    return false;
                }
                else if (cboFilial.SelectedIndex == -1)
                {
                    MessageBox.Show("Selecione a Filial.", this.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information);
                    cboFilial.Focus();
                    return false;
                }
                else if (cboPeriodo.SelectedIndex == -1)
                {
                    MessageBox.Show("Selecione o Período.", this.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information);
                    cboPeriodo.Focus();
                    return false;
                }
                else if (cboTipo.SelectedIndex == -1)
                {
                    MessageBox.Show("Selecione o Tipo.", this.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information);
                    cboTipo.Focus();
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro: {ex.Message} / {ex.StackTrace}", nameof(frmDetalheManutencao),
                    nameof(ConsisteCampos));
                return false;
            }
        }

        #endregion

        #region Events

        /// <summary>
        /// KeyPreview is set on the form, so these keys reach this handler before the focused
        /// control.
        /// </summary>
        private void frmDetalheManutencao_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == ((char)Keys.Escape))
            {
                // Escape disposes the form, which closes it.
                base.Dispose();
            }
            else if (e.KeyChar == ((char)Keys.Enter))
            {
                // Enter moves focus to the next control, as Tab does, and is marked handled so the
                // focused control does not receive it.
                ProcessTabKey(true);
                e.Handled = true;
            }
        }

        private void txtAno_KeyPress(object sender, KeyPressEventArgs e)
        {
            // A keystroke is discarded whenever Util.ObrigaNumero returns true.
            e.Handled = Util.ObrigaNumero(e);
        }

        private void txtQtdeRegistros_KeyPress(object sender, KeyPressEventArgs e)
        {
            e.Handled = Util.ObrigaNumero(e);
        }


        /// <summary>
        /// Moves one page forward. On the last page the increment is undone and nothing is
        /// reloaded.
        /// </summary>
        private void btnProximo_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                PosAtual += 1;
                if (PosAtual > paginacao.Count - 1)
                {
                    PosAtual -= 1;
                    return;
                }

                // ProcessarPagina is not awaited, so FecharAguarde is set while the rows may still
                // be loading.
                clsGeralPainel.MensagemAguarde(this, "Carregando Próxima Página...");
                this.ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        private void btnUltimo_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                clsGeralPainel.MensagemAguarde(this, "Carregando Última Página...");
                // With no pages this sets PosAtual to -1, and ProcessarPagina then shows all of
                // dtPages.
                PosAtual = paginacao.Count - 1;
                this.ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        private void btnPrimeiro_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                clsGeralPainel.MensagemAguarde(this, "Carregando Primeira Página...");
                PosAtual = 0;
                this.ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
                clsGeralPainel.FecharAguarde = true;
            }
        }

        /// <summary>
        /// Moves one page back. On the first page the decrement is undone and nothing is reloaded.
        /// </summary>
        private void btnAnterior_Click(object sender, EventArgs e)
        {
            if (dtPages != null)
            {
                PosAtual -= 1;
                if (PosAtual < 0)
                {
                    PosAtual += 1;
                    return;
                }
                clsGeralPainel.MensagemAguarde(this, "Carregando Página Anterior...");
                this.ProcessarPagina();
                clsGeralPainel.FecharAguarde = true;
            }
            else
            {
               clsGeralPainel.FecharAguarde = true;
            }
        }

        #endregion
    }
}
