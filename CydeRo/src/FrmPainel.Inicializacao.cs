/*
 * Sets up the monitoring panel form. The constructor takes optional launch parameters, and the
 * Load handler fills the filter lists, combos and settings grids from the database, the ini file
 * and web calls, then applies those parameters and runs a search. Load calls CarregarCampos, which
 * loads the fixed status lists, the company checklist and combos, the settings grids, the register
 * list and the certificate grid in a fixed order. This comes before ExecutaMetodoExterno because
 * applying the parameters matches against chkFilialList items that must already exist. Errors
 * during Load are logged, shown in a message box and close the form.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Collections.Generic;
using EvneNex;
using EvneNex.Model;
using CydeRo.Model.Processamentos.ProcessamentoRegistros;
using System.Threading.Tasks;
using System.Net;
using System.Linq;
using static CydeRo.Model.ProcessamentosAutomaticos;
using System.Drawing;
using LinearTransportador;
using RenveLio.Entities;
using EvneNex.DB;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        private string Str_XmlProt = "";
        private string lstNaoEncontrado = "";
        private string StrChaveNFe = "";
        private string StrProtocoloNFCe = "";
        private string StrProtocoloNFCeAut = "";
        private string _parametroExterno = "";
        private int nLojaNFCe = 0;
        private int nCaixa = 0;
        private int ncStat = 0;
        private int nStatus = 0;
        private int iTipoArq = 0;
        private int iSerieNFCe = 0;
        private long lNumNFCe = 0;
        private long lNRV = 0;
        private string StrPathFile = "";
        private string strDataRec = "";
        private int iContProc = 0;
        /// <summary>
        /// Starts at 23 rather than zero; its use is not shown here.
        /// </summary>
        private int iContGrafs = 23;
        private string strPath = "";
        private long idregistro = 0;
        private int ContProcRegistro = 0;
        /// <summary>
        /// Rows per grid page. It is set from the launch parameters in the constructor when they
        /// give a non-zero numRegistros, otherwise from the grid height in FrmPainel_Load.
        /// </summary>
        private int qtdLinhaMax = 0;
        private int qtdRegs = 0;
        private int PosIni = 0;
        private int PosFim = 0;
        private int PosAtual = 0;
        /// <summary>
        /// Page boundaries for the main grid; PosIni, PosFim and PosAtual track the current
        /// position within this list.
        /// </summary>
        private List<Model.Paginacao> paginacao = new List<Model.Paginacao>();
        private int PosIniExp = 0;
        private int PosFimExp = 0;
        private int PosAtualExp = 0;
        /// <summary>
        /// Same paging state as above, kept separately for the exportation grid.
        /// </summary>
        private List<Model.Paginacao> paginacaoExp = new List<Model.Paginacao>();
        private WSFiltros filtros = new WSFiltros();
        private bool FinalizarWS = false;
        public bool executarManutencaoRegistros = false;
        public bool executarRecriarXMLsFaltantes = false;
        public bool executarImportacaoColetor = false;
        private bool InserirExtensaoCaixa = false;
        private bool apenasXMLCancelado = false;
        private string ExtensaoCaixa = "";

        private Model.clsGeralPainel clsgeralpainel = new Model.clsGeralPainel();
        private string valorConfigAnterior = "";
        private int UserCode = 0;
        private int ReasonCode = 0;
        private bool loadGridExportationXML = false;
        private int codigoModelo = 0;

        /// <summary>
        /// True when the machine name contains "desenv" in any letter case. It is evaluated once,
        /// when the form object is created.
        /// </summary>
        private bool _bdesenv = SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0;
        private string emailDestinatario = "";

        /// <summary>
        /// Token source that the unused-number export work can observe; it is created up front, so
        /// it is never null at first use.
        /// </summary>
        private System.Threading.CancellationTokenSource _cancelTokenSourceExportaInutilizados = new System.Threading.CancellationTokenSource();
        /// <summary>
        /// Holds the running unused-number export task, or null when none has been started.
        /// </summary>
        private Task _inutilizacaoEmExecucao = null;

        private LinearTransportador.Iniciador _transportadorIniciador = null;
        /// <summary>
        /// parametrosIniciais_ is null on a normal launch. When another screen opens the panel, it
        /// carries the dates, branch, number range and search type to preset.
        /// </summary>
        public FrmPainel(Model.mdlMetodosExternos parametrosIniciais_ = null)
        {
            // Applied before InitializeComponent so that controls are created under the regional
            // settings this call sets.
            Util.RegionalWindowsOptions();

            InitializeComponent();

            if (parametrosIniciais_ != null)
            {
                _parametrosIniciais = parametrosIniciais_;
                _parametroExterno = _parametrosIniciais.ParametroExterno;
                // A zero numRegistros leaves qtdLinhaMax at 0, so FrmPainel_Load later derives it
                // from the grid height instead.
                if (_parametrosIniciais.numRegistros != 0)
                    qtdLinhaMax = Int32.Parse(_parametrosIniciais.numRegistros.ToString());
            }

            _wsProcessosService = new Services.WSProcessosService(new Services.WebRequestService());
        }

        /// <summary>
        /// Copies the launch parameters into the filter controls. It does nothing when the panel
        /// was opened without them.
        /// </summary>
        private void SetarMetodosExternos()
        {
            if (_parametrosIniciais == null)
            {
                return;
            }

            // A TipoPesquisa of -1 selects the pending-GED checkbox. Positive values are applied
            // separately, as pre-checked items in Carregar_StatusWSArqs.
            if (_parametrosIniciais.TipoPesquisa == -1)
            {
                chkPendGED.Checked = true;
            }

            cboData.Value = _parametrosIniciais.DataInicio;
            cboDataFim.Value = _parametrosIniciais.DataFim;
            // The Text properties are rewritten as short dates so the text matches the Value just
            // set. VerificarContPendParados later parses cboData.Text.
            cboData.Text = cboData.Value.ToShortDateString();
            cboDataFim.Text = cboDataFim.Value.ToShortDateString();

            if (_parametrosIniciais.NumNfceInicio.ToString() != "" && _parametrosIniciais.NumNfceFim.ToString() != "")
            {
                txtNFCe.Text = _parametrosIniciais.NumNfceInicio.ToString();
                txtNFCeF.Text = _parametrosIniciais.NumNfceFim.ToString();
            }

            // Leaves exactly the launch branch checked and unchecks every other item. The match
            // compares item text, so it only works after CarregaListaFilial has filled the list.
            for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
            {
                if (chkFilialList.Items[i].ToString() == Convert.ToString(_parametrosIniciais.Filial))
                    chkFilialList.SetItemChecked(i, true);
                else
                    chkFilialList.SetItemChecked(i, false);
            }
            
            // Forces the period filter on so that the search uses the launch date range.
            chkPeriodo.Checked = true;

            if (_parametrosIniciais != null)
            {
                if (_parametrosIniciais != null)
                {
                    txtRegistros.Text = _parametrosIniciais.numRegistros.ToString();
                }
                   
            }
        }

        /// <summary>
        /// Runs on every load. Without launch parameters the presets are skipped, but
        /// ExecutarPesquisa still runs with the default filters.
        /// </summary>
        private void ExecutaMetodoExterno()
        {
            SetarMetodosExternos();

            ExecutarPesquisa();
        }

        private void FrmPainel_Load(object sender, EventArgs e)
        {
            try
            {
                // Created first so that it exists before any other part of Load runs.
                importacaoColetor = new CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor.ImportacaoColetorService(this);

                if (_parametrosIniciais == null)
                {
                    string Filtro = RetornaFiltroSQLPainel();
                }

                // These tabs are taken out of the tab controls at run time, so they never appear
                // to the user.
                tbUtil.TabPages.Remove(tbManutTrib);
                tbPages.TabPages.Remove(tbTestes);
                Text = "Painel de Monitoramento CydeRo " + clsGeralBM.RetornaDiretorioBaseVersao();
                Text += " - .NET: " + GetDotNetVersion.VersaoDOTNET();

                btnEndPublicado.Enabled = false;

                // Sets the shared static flag together with the timer. Both appear to be needed
                // for the periodic refresh to run.
                CydeRo.Model.clsGeralPainel.HabilitaTimer = true;
                ThrTimer.Enabled = true;
                clsgeralpainel.THDWsLinearStatusOperacional(1, 999, "", 0, true);
                string sNomeComputador = System.Environment.MachineName;

                // Decides bPainelAPI before the fields and grids are loaded.
                VerificaTipoPainel();

                // A failure in this inner block is swallowed so that the rest of Load still runs.
                // Its date strings are built as day/month/year with no zero padding.
                try
                {
                    if (btn != null)
                        btn.Enabled = false;

                    if (ctx != null)
                        ctx.Items[0].Enabled = false;

                    // The analytic range defaults to the first day of the current month through
                    // today.
                    dtInicioAnalitico.Text = "01/" + DateTime.Now.Month.ToString() + "/" + DateTime.Now.Year.ToString();
                    dtFimAnalitico.Text = DateTime.Now.Day.ToString() + "/" + DateTime.Now.Month.ToString() + "/" + DateTime.Now.Year.ToString();
                }
                catch
                {
                }

                Util.CriarLog("Iniciar Atualização do Painel [1]", "FrmPainel", "FrmPainel_Load", false, false, false, false);
                DtgMonitor.Rows.Clear();

                Util.CriarLog("Iniciando CarregaCampos", "FrmPainel", "FrmPainel_Load", false, false, false, false);
                // Must run before AtualizaPainelNFCe and ExecutaMetodoExterno, which read the
                // lists and combos it fills.
                CarregarCampos();
                Util.CriarLog("Iniciar Atualização do Painel [2]", "FrmPainel", "FrmPainel_Load", false, false, false, false);
                AtualizaPainelNFCe(dtPages);
                Util.CriarLog("Iniciar Atualização do Painel [3]", "FrmPainel", "FrmPainel_Load", false, false, false, false);
               
                // Fits the page size to the visible grid at 22 pixels per row. For example, height
                // 500 with a 60-pixel header gives (500 - 60) / 22 = 20 rows, with integer
                // division dropping the remainder.
                if (_parametrosIniciais == null || _parametrosIniciais.numRegistros == 0)
                    qtdLinhaMax = ((DtgMonitor.Height - DtgMonitor.ColumnHeadersHeight) / 22);

                // A grid shorter than one row gives 0, which leaves txtRegistros unchanged.
                if (qtdLinhaMax > 0)
                    txtRegistros.Text = qtdLinhaMax.ToString();

                // On development machines the panel starts with auto-refresh and scrolling on;
                // elsewhere the period filter is turned on instead.
                if (SystemInformation.ComputerName.ToLower().IndexOf("desenv") >= 0)
                {
                    chkAtuAuto.Checked = true;
                    chkRolagem.Checked = true;
                }
                else
                {
                    chkPeriodo.Checked = true;
                }

               
                txtResult.Text = "";
                dtMes.Format = DateTimePickerFormat.Custom;
                dtMes.CustomFormat = "MM/yyyy"; //exibe mês e ano

                // Runs last, so the launch parameters override the defaults set above.
                ExecutaMetodoExterno();

            }
            catch (Exception ex)
            {
                // Any failure in Load is logged with its stack trace and shown, and the form
                // closes instead of opening half-initialised.
                Util.CriarLog("Falha ao inicializar o Painel, Erro: " + ex.Message + " / " + ex.StackTrace, "FrmPainel", "FrmPainel_Load", false, false, false, false);
                MessageBox.Show("Falha ao inicializar o Painel, Erro: " + ex.Message + " / " + ex.StackTrace, "Inicialização Painel", MessageBoxButtons.OK, MessageBoxIcon.Error);
                this.Close();
            }
        }

        private void Carregar_NomeIntegracao()
        {
            try
            {
                cboNome_int.Items.Add("EPROMO");
                cboNome_int.Items.Add("MELIUZ");
                cboNome_int.Items.Add("LECUPON");
                cboNome_int.Items.Add("BONDSCLUB");
                cboNome_int.Items.Add("RENNETRA");
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Carregar_OrigemIntegracao()
        {
            try
            {
                cboOrigem_int.Items.Add("ZENBEZO");
                cboOrigem_int.Items.Add("DORVATRO");
                cboOrigem_int.Items.Add("LINEARMONITOR");
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Carregar_StatusLogCFe()
        {
            try
            {
                chkLogCFe.Items.Add(new Model.ClsItemData("Reg. Divergentes", "99"), false);
                chkLogCFe.Items.Add(new Model.ClsItemData("Autorizado", "00"), false);
                chkLogCFe.Items.Add(new Model.ClsItemData("Contingência", "09"), false);
                chkLogCFe.Items.Add(new Model.ClsItemData("Cancelado", "02"), false);
                chkLogCFe.Items.Add(new Model.ClsItemData("Inutilizado", "05"), false);
                chkLogCFe.Items.Add(new Model.ClsItemData("Denegado", "04"), false);


            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Carregar_StatusWSArqs()
        {
            try
            {


                // TipoPesquisa comes from the calling screen; 0 means no launch parameters. Only
                // the item whose value equals it starts checked. The display order is not the
                // numeric order (the fourth item carries "4", the fifth "3"), so code that reads
                // items by index depends on this sequence.
                int TipoPesquisa = _parametrosIniciais == null ? 0 : _parametrosIniciais.TipoPesquisa; //valor que veio da tela de PendenteGED ou CancPendenteGED

                //NOTE: caso seja alterando a ordem abaixo, validar algumas funcionalidades que estão usando o indice dos items na combo!!
                chkStatusArq.Items.Add(new Model.ClsItemData("Autorizada", "1"), (TipoPesquisa == 1) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Contingência", "9"), (TipoPesquisa == 9) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Cancelado", "2"), (TipoPesquisa == 2) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Inutilizado", "4"), (TipoPesquisa == 4) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Pendente", "3"), (TipoPesquisa == 3) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Rejeitado", "5"), (TipoPesquisa == 5) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("CANC Pendente", "6"), (TipoPesquisa == 6) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("INUT Pendente", "7"), (TipoPesquisa == 7) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Ent. Devolução", "8"), (TipoPesquisa == 8) ? true : false);
                chkStatusArq.Items.Add(new Model.ClsItemData("Denegado", "10"), (TipoPesquisa == 10) ? true : false);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Carregar_TipoArq()
        {
            try
            {           
                // The values "1" to "4" are separate from the chkStatusArq values, even where the
                // labels match.
                chkTipoArq.Items.Add(new Model.ClsItemData("Normal", "1"), false);
                chkTipoArq.Items.Add(new Model.ClsItemData("Contingência", "2"), false);
                chkTipoArq.Items.Add(new Model.ClsItemData("Pendente", "3"), false);
                chkTipoArq.Items.Add(new Model.ClsItemData("CANC Pendente", "4"), false);
            }
            catch (Exception)
            {
                throw;
            }


        }

        /// <summary>
        /// Downloads the company certificate data through a web call and shows one grid row per
        /// company. It also adds each branch, checked, to lstFiliais and logs the list of branch
        /// codes.
        /// </summary>
        private void Carregar_GRIDEmpresa()
        {
            try
            {
                DataTable dtCadEmpresa = new DataTable();
                Util.CriarLog("Carregando GRIDEmpresa");

                List<string> listaFiliais = new List<string>();

                // The call fills dtCadEmpresa through ref. The grid columns named below must
                // exist, or the indexer throws and the error reaches CarregarCampos.
                Util.WS_Download_Certificados(ref dtCadEmpresa);

                grdCerts.Rows.Clear();
                foreach (DataRow dr in dtCadEmpresa.Rows)
                {
                    DataGridViewRow gvr = new DataGridViewRow();
                    gvr.CreateCells(grdCerts);

                    gvr.Cells[grdCerts.Columns["g_filial"].Index].Value = dr["Filial"];
                    gvr.Cells[grdCerts.Columns["g_razao"].Index].Value = dr["Razão"];
                    gvr.Cells[grdCerts.Columns["g_cnpj"].Index].Value = dr["cnpj"];
                    gvr.Cells[grdCerts.Columns["g_csc"].Index].Value = dr["CSC"];
                    gvr.Cells[grdCerts.Columns["g_idtoken"].Index].Value = dr["IdToken"];
                    gvr.Cells[grdCerts.Columns["g_validade"].Index].Value = dr["validade"];
                    gvr.Cells[grdCerts.Columns["g_status"].Index].Value = "Sefaz";

                    gvr.Cells[grdCerts.Columns["g_nomeFantasia"].Index].Value = dr["nomefantasia"];
                    gvr.Cells[grdCerts.Columns["g_UF"].Index].Value = dr["uf"];
                    gvr.Cells[grdCerts.Columns["g_SGRConfig"].Index].Value = "Config";

                    grdCerts.Rows.Add(gvr);

                    // Branch codes are zero-padded to three digits, so branch 7 with name X
                    // appears as "007 - X".
                    lstFiliais.Items.Add($"{Convert.ToInt32(dr["Filial"]).ToString("000")} - {dr["Razão"]}", true);
                    listaFiliais.Add(Convert.ToInt32(dr["Filial"]).ToString("000"));
                }

                Util.CriarLog($"carregando listaFiliais {string.Join(",", listaFiliais)}");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Any exception from these loaders is rethrown into FrmPainel_Load, which closes the form.
        /// Carregar_Configuracoes is the exception: it only logs and returns false.
        /// </summary>
        private void CarregarCampos()
        {
            try
            {
                Carregar_TipoArq();
                Carregar_StatusWSArqs();
                Carregar_StatusLogCFe();
                Carregar_OrigemIntegracao();
                Carregar_NomeIntegracao();


              
                // Runs before the caixa and grid loaders because it fills chkFilialList and the
                // branch combos the rest of the panel filters on.
                Carregar_Filial();
                Carregar_Configuracoes();
                // The arguments -1 and true select every branch and include SAT registers; the
                // method body is not in this file.
                Carregar_Caixas(-1, true);
                Carregar_GRIDEmpresa();
                Model.ProcessamentosAutomaticos.CarregarProcessamentos(cboProcTipos);
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Carregar_Filial()
        {
            try
            {
                // An empty code reloads chkFilialList with every company checked.
                CarregaListaFilial("");

                CarregaCampos(cboFilial);
                CarregaCampos(cboFilial_int);
                CarregaCampos(cboFilialLacunas);
                CarregaCampos(cboFilialTrib);
                // This combo is loaded with carregarSAT false, so its caixa query selects only
                // type 3 registers.
                CarregaCampos(cboFilialProc, false);
                CarregaCampos(cboFilialXMLFaltante);
                CarregaCampos(cboProcFilial);
                CarregaCampos(cboFilialCaixaAtivos);
                CarregaCampos(cboFilialExp);
                CarregaCampos(cboDevolucaoFilial);
                CarregaCampos(cboExportInutFilial);
                CarregaCampos(cboFilialAnalitico);
            }
            catch (Exception)
            {
                throw;
            }

        }

        private void VerificaTipoPainel()
        {
            try
            {
                string iniPath = $"{VelriVelIni.RetornaAppPath(null)}VelriVel.ini";
                ArquivoIni MyIni = new ArquivoIni(iniPath);

                string iniProvider = MyIni.Read("provider", "Settings");
                string currentDirectory = System.AppDomain.CurrentDomain.BaseDirectory;
                string hostNome = System.Net.Dns.GetHostName();
                iniProvider = iniProvider.ToLower();

                // An empty provider leaves bPainelAPI as it was.
                if (!String.IsNullOrEmpty(iniProvider))
                {

                    if ((iniProvider) == "localhost" || (iniProvider) == "127.0.0.1")
                        bPainelAPI = true;
                    else if ((currentDirectory.ToLower().Contains("debug")))
                        bPainelAPI = true;
                    else if ((hostNome.ToLower().IndexOf(iniProvider) >= 0))
                        bPainelAPI = true;


                    // The DNS lookup only runs when none of the cheaper text checks matched.
                    if (!bPainelAPI)
                    {
                        IPHostEntry IPHost = Dns.GetHostByName(hostNome);

                        foreach (IPAddress addr in IPHost.AddressList)
                        {
                            if (addr.ToString() == iniProvider)
                            {
                                bPainelAPI = true;
                                break;
                            }
                        }
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rebuilds a comma-separated branch list from only the parts that parse as integers. For
        /// example, "1, 02,x" becomes "1,2": whitespace is trimmed, leading zeros are dropped and
        /// non-numbers are discarded. Empty or null input returns "".
        /// </summary>
        private string FiltroFilialSeguro(string filtroFilial)
        {
            List<string> filiais = new List<string>();

            if (String.IsNullOrEmpty(filtroFilial))
                return "";

            foreach (string item in filtroFilial.Split(','))
            {
                int filial;
                if (int.TryParse(item.Trim(), out filial))
                    filiais.Add(filial.ToString());
            }

            return string.Join(",", filiais);
        }

        /// <summary>
        /// Fills a ComboBox with caixa numbers. Without a combo it targets cboCaixa. FiltroFilial
        /// "0" means all branches; carregarSAT chooses between types 2 and 3 or type 3 only.
        /// Returns false on any error instead of throwing.
        /// </summary>
        private bool CarregaCaixas(string FiltroFilial = "0", ComboBox cboCx = null, bool carregarSAT = true)
        {
            try
            {
                if (cboCx == null)
                    cboCx = cboCaixa;

                DataTable dt;
                string strSqlAux = "select caixa, tipo from cadecf where ";

                if (carregarSAT)
                    strSqlAux += "tipo in (2,3) ";
                else
                    strSqlAux += "tipo = 3 ";

                if (FiltroFilial != "0")
                    strSqlAux += "and filial in (" + FiltroFilialSeguro(FiltroFilial) + ") ";


                // Grouping by filial, caixa and tipo means the same caixa number can be added more
                // than once when it exists in several branches or types.
                strSqlAux += "group by filial, caixa, tipo order by filial asc, caixa asc, tipo"; //Query Default

                dt = BaseModel.ExecutaQueryDT(strSqlAux);
                
                cboCx.Items.Clear();
                // The leading empty item is a blank choice ahead of the caixa numbers.
                cboCx.Items.Add("");

                foreach (DataRow dr in dt.Rows)
                {
                    cboCx.Items.Add(dr["caixa"]);

                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Same query as the ComboBox overload, but for a CheckedListBox. A null list returns false
        /// instead of defaulting, and no blank item is added.
        /// </summary>
        private bool CarregaCaixas(string FiltroFilial = "0", CheckedListBox cboCx = null, bool carregarSAT = true)
        {
            try
            {
                if (cboCx == null)
                    return false;

                DataTable dt;
                string strSqlAux = "select caixa, tipo from cadecf where ";

                if (carregarSAT)
                    strSqlAux += "tipo in (2,3) ";
                else
                    strSqlAux += "tipo = 3 ";

                if (FiltroFilial != "0")
                    strSqlAux += "and filial in (" + FiltroFilialSeguro(FiltroFilial) + ") ";


                strSqlAux += "group by filial, caixa, tipo order by filial asc, caixa asc, tipo"; //Query Default
                
                dt = BaseModel.ExecutaQueryDT(strSqlAux);

                cboCx.Items.Clear();
                foreach (DataRow dr in dt.Rows)
                {
                    cboCx.Items.Add(dr["caixa"]);

                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Appends every company code to the combo without clearing it first. It then runs the
        /// caixa query over all branches, and for two specific combos adds the caixas to their
        /// companion controls, but only when the combo already has text. Errors are logged and
        /// reported as false.
        /// </summary>
        private bool CarregaCampos(ComboBox cbo, bool carregarSAT = true)
        {
            try
            {
                DataTable dt;
                string strSqlAux = "";
                string strSqlAux2 = "";

                strSqlAux = "select emp_codigo from empresa order by emp_codigo";
                strSqlAux2 = "select caixa, tipo from cadecf where ";

                if (carregarSAT)
                    strSqlAux2 += "tipo in (2,3) ";
                else
                    strSqlAux2 += "tipo = 3 ";

                strSqlAux2 += "group by filial, caixa, tipo order by filial asc, caixa asc, tipo"; //Query Default

                dt = BaseModel.ExecutaQueryDT(strSqlAux);

                foreach (DataRow dr in dt.Rows)
                {
                    cbo.Items.Add(dr["emp_codigo"]);
                }
                #region CARREGA QUERY caixa, tipo from cadecf
                // This query has no branch filter, so the companion controls receive caixas from
                // every branch.
                dt = BaseModel.ExecutaQueryDT(strSqlAux2);

                foreach (DataRow dr in dt.Rows)
                {
                    // cboFilial's registers go to cboCaixa through CarregaCaixas, not here.
                    if (cbo.Name == "cboFilialProc" && !String.IsNullOrEmpty(cboFilialProc.Text))
                    {
                            chkProcCaixas.Items.Add(dr["caixa"]);
                    }
                    else if (cbo.Name == "cboDevolucaoFilial" && !String.IsNullOrEmpty(cboDevolucaoFilial.Text))
                    {
                            cboDevolucaoCaixa.Items.Add(dr["caixa"]);
                    }
                }
                #endregion CARREGA QUERY caixa, tipo from cadecf
                return true;
            }
            catch (Exception err)
            {
                Util.CriarLog("Erro: " + err.Message + " / " + err.StackTrace, "FrmPainel", "CarregaCampos", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// With an empty codEmp it reloads chkFilialList from the empresa table, every item checked
        /// and carrying its running position as value. With a comma list it only changes which
        /// existing items are checked. Errors are logged and rethrown.
        /// </summary>
        private void CarregaListaFilial(string codEmp = "")
        {
            try
            {
                if (codEmp == "")
                {
                    DataTable FilialTb;
                    string strLstEmp = string.Empty;
                    int x = 0;
                    string cmdSQL = "select emp_codigo from empresa order by emp_codigo";

                    chkFilialList.Items.Clear();
                    chkFilial.Checked = true;
                    FilialTb = BaseModel.ExecutaQueryDT(cmdSQL);

                    foreach (DataRow linha in FilialTb.Rows)
                    {
                        // Each item carries its running position, starting at 0, as its value,
                        // while its display text is the company code.
                        chkFilialList.Items.Add(new Model.ClsItemData(Convert.ToString(linha["emp_codigo"]), Convert.ToString(x)), true);

                        if (strLstEmp != "") strLstEmp += ",";
                        strLstEmp += Convert.ToString(linha["emp_codigo"]);
                        x++;
                    }
                }
                else
                {
                    chkFilial.Checked = false;
                    // Codes are compared as exact strings against each item's text, so "1" does
                    // not match an item shown as "01", and spaces after commas prevent a match.
                    string[] arrEmpresas = codEmp.Split(',');

                    for (int i = 0; i <= chkFilialList.Items.Count - 1; i++)
                    {
                        int index = Array.IndexOf(arrEmpresas, chkFilialList.Items[i].ToString());

                        if (index != -1)
                            chkFilialList.SetItemChecked(i, true);
                        else
                            chkFilialList.SetItemChecked(i, false);
                    }

                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message, "FrmPainel", "CarregaListaFilial", false, true, false, false);
                throw;
            }

        }

        /// <summary>
        /// Loads the three settings sections in order. The first failure skips the remaining
        /// sections, is logged, and returns false without stopping FrmPainel_Load.
        /// </summary>
        private bool Carregar_Configuracoes()
        {
            try
            {
                Carregar_Configuracoes_Geral();
                Carregar_Configuracoes_Empresa();

                Carregar_Configuracoes_LinearTransportador();

                return true;
            }
            catch (Exception err)
            {
                Util.CriarLog("Erro: " + err.Message, "FrmPainel", "CarregarCampos_Configuracoes", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// Adds one grdConfigEmpresa row per store setting, with the RX cell tagged "RX". A null
        /// result adds no rows. Existing rows are kept.
        /// </summary>
        private void Carregar_Configuracoes_Empresa()
        {
            try
            {
                DataGridViewRow gvr;

                ConfiguracaoWSLinearLoja wsConfigEmpresa = new ConfiguracaoWSLinearLoja();
                List<ConfiguracaoWSLinearLoja> resultado = wsConfigEmpresa.CarregarConfiguracaoWSLinearLoja();
                if (resultado == null)
                    return;
                foreach (ConfiguracaoWSLinearLoja item in resultado)
                {
                    gvr = new DataGridViewRow();
                    gvr.CreateCells(grdConfigEmpresa);
                    gvr.Cells[0].Value = item.Id;
                    gvr.Cells[1].Value = item.loja;
                    gvr.Cells[2].Value = item.RX;
                    gvr.Cells[2].Tag = "RX";

                    grdConfigEmpresa.Rows.Add(gvr);
                    // Disposing after Rows.Add follows the same pattern used in
                    // Carregar_Configuracoes_Geral.
                    gvr.Dispose();

                }
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Shows the environment, timeout and layout parameters from the database, the database
        /// name and provider from VelriVel.ini, and three web-service settings in DtgInfo. The last
        /// three rows have their value cells tagged with a key.
        /// </summary>
        private void Carregar_Configuracoes_Geral()
        {
            try
            {
                string iniPath = $"{VelriVelIni.RetornaAppPath(null)}VelriVel.ini";
                ArquivoIni MyIni = new ArquivoIni(iniPath);

                DataGridViewRow gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo);
                gvr.Cells[0].Value = "Ambiente NFCe";
                gvr.Cells[1].Value = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE");
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo);
                gvr.Cells[0].Value = "TimeOut de Transmissão";
                gvr.Cells[1].Value = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS");
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo);
                gvr.Cells[0].Value = "Layout NFCe";
                gvr.Cells[1].Value = DBHelper.LerParametro("PDV_NFCE_VERSAO_LAYOUT");
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo);
                gvr.Cells[0].Value = "Banco de Dados";
                gvr.Cells[1].Value = MyIni.Read("nomebanco", "settings");
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo);
                gvr.Cells[0].Value = "Provider";
                gvr.Cells[1].Value = MyIni.Read("provider", "settings");
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo, Name = "PASTACONT");
                gvr.Cells[0].Value = "Pasta CONTINGÊNCIA";
                gvr.Cells[1].Value = clsGeralBM.configWS.PastaCONT;
                // The tag gives code a fixed key for this setting, independent of the row
                // position.
                gvr.Cells[1].Tag = "PASTACONT";
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo, Name = "PASTAPEND");
                gvr.Cells[0].Value = "Pasta PENDENTE";
                gvr.Cells[1].Value = clsGeralBM.configWS.PastaPEND;
                gvr.Cells[1].Tag = "PASTAPEND";
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();

                gvr = new DataGridViewRow();
                gvr.CreateCells(DtgInfo, Name = "PROCESSARCONTPEND");
                gvr.Cells[0].Value = "PROCESSAR CONTPEND";
                gvr.Cells[1].Value = clsGeralBM.configWS.ProcessarCONTPEND;
                gvr.Cells[1].Tag = "PROCESSARCONTPEND";
                DtgInfo.Rows.Add(gvr);
                gvr.Dispose();
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Reads the transport settings and adjusts the layout. When enabled, the icon is shown and
        /// the navigator and record label move left by the icon width plus a margin; when disabled,
        /// both are right-aligned inside groupBox1. It also mirrors the settings in the edit
        /// controls and asks the service whether a restart is pending.
        /// </summary>
        private void Carregar_Configuracoes_LinearTransportador()
        {
            try
            {
                ConfiguracaoTransportador config = ConfiguradorTransportador.CarregarConfiguracoes();
                if (config != null)
                {
                    if (config.Habilitado)
                    {
                        ptbLinearTransportador.Visible = true;
                        // The enabled branch shifts positions relative to where they are now. For
                        // example, with a 32-pixel icon, a navigator at X 600 moves to 558 and the
                        // label moves 49 pixels left.
                        grpNavigator.Location = new Point(grpNavigator.Location.X - ptbLinearTransportador.Size.Width - 10, grpNavigator.Location.Y);
                        lblRegistros.Location = new Point(lblRegistros.Location.X - ptbLinearTransportador.Size.Width - 17, lblRegistros.Location.Y);
                    }
                    else
                    {
                        ptbLinearTransportador.Visible = false;
                        grpNavigator.Location = new Point(groupBox1.Right - grpNavigator.Size.Width - 10, grpNavigator.Location.Y);
                        lblRegistros.Location = new Point(groupBox1.Right - lblRegistros.Size.Width - grpNavigator.Size.Width - 10, lblRegistros.Location.Y);
                    }

                    chkTransportadorHabilitado.Checked = config.Habilitado;

                    if (config.Habilitado)
                        gpbLinearTransportador.Enabled = true;
                    else
                        gpbLinearTransportador.Enabled = false;

                    txtIdentificadorTransp.Text = config.Identificador;
                    chkHabilitarTodosTransp.Checked = config.HabilitarTodosPdvs;

                    // The reply must be "True" or "False" in any case for Convert.ToBoolean. Other
                    // text throws, and the exception surfaces in Carregar_Configuracoes as a false
                    // return.
                    string retorno = Model.clsGeralPainel.WRequestTransportadorWS(Model.FuncaoTransportador.ReinicializacaoNecessaria);
                    if (!String.IsNullOrEmpty(retorno))
                    {
                        lblReinicializacaoTransportador.Visible = Convert.ToBoolean(retorno);
                    }
                    else
                        lblReinicializacaoTransportador.Visible = false;
                }

                // Reached even when config is null, but not when any step above throws.
                _started = true;
            }
            catch
            {
                throw;
            }

        }

        /// <summary>
        /// Counts the chosen month's records in status 3, 5 and 9, shows the alert icon when any
        /// exist, and puts a per-status summary in its tooltip. Returns true when the query ran and
        /// false when it failed, in which case the icon keeps its previous state.
        /// </summary>
        private bool VerificarContPendParados()
        {
            string Msg = "";
            // The table is chosen per month from cboData as MMyy; month 3 of year 25 gives
            // wslinear0325_arqs. This line is outside the try, so unparseable text in cboData
            // throws to the caller.
            string nomeTable = "wslinear" + Convert.ToDateTime(cboData.Text).ToString("MMyy") + "_arqs";
            string cmdSQLAux = "SELECT ws.status_arq , count(ws.status_arq) as totalarq ";
            cmdSQLAux = cmdSQLAux + "FROM " + nomeTable + " ws WHERE ws.status_arq IN(3,5,9) group by ws.status_arq";

            #region verificar se existem itens pendentes
            try
            {
                DataTable dt = BaseModel.ExecutaQueryDT(cmdSQLAux);

                if (dt.Rows.Count > 0)
                {
                    pctAlerta.Visible = true;
                    // Rows exist only when at least one of the three statuses has records, because
                    // the WHERE clause limits the grouping to them.
                    Msg = "Atenção, no mês referido, existem NFCe(s): \r\n";
                }
                else
                {
                    pctAlerta.Visible = false;
                    Msg = "";
                }



                foreach (DataRow dr in dt.Rows)
                {
                    if (dr["status_arq"].ToString() == "9")
                        Msg = Msg + dr["totalarq"].ToString() + " Em Contingência \r\n";
                    if (dr["status_arq"].ToString() == "3")
                        Msg = Msg + dr["totalarq"].ToString() + " Em Pendência \r\n";
                    if (dr["status_arq"].ToString() == "5")
                        Msg = Msg + dr["totalarq"].ToString() + " Em Rejeição \r\n";
                }

                // Appended even when there are no rows, so the tooltip holds only this sentence
                // while the icon stays hidden.
                Msg += "Verifique o quanto antes!!!";
                tp.SetToolTip(pctAlerta, Msg);

                dt.Dispose();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
            #endregion verificar se existem itens pendentes

        }

        /// <summary>
        /// Builds a DataGridView that is not attached to the form, with 19 named columns. The first
        /// argument of each Add is the key that Cells["..."] lookups use. Returns null if building
        /// fails.
        /// </summary>
        private DataGridView CriarTabelaDTG()
        {
            try
            {
                DataGridView tempDT = new DataGridView();
                DataGridViewColumn tempDCL = new DataGridViewColumn();

                tempDT.Columns.Add("Selecionado", "Sel.");
                tempDT.Columns.Add("Data", "Data");
                tempDT.Columns.Add("Hora", "Hora");
                tempDT.Columns.Add("Recebido", "Recebido");
                tempDT.Columns.Add("Caixa", "Caixa");
                tempDT.Columns.Add("RV", "RV");
                tempDT.Columns.Add("NumNFCe", "Núm NFCe");
                tempDT.Columns.Add("Serie", "Série");
                tempDT.Columns.Add("Filial", "Filial");
                tempDT.Columns.Add("cpfcnpj", "Dest. CPF/CNPJ");
                tempDT.Columns.Add("vlrNFCe", "Valor NFCe");
                tempDT.Columns.Add("Statusreg", "Status");
                tempDT.Columns.Add("StatusCFe", "Status LogCFe");
                tempDT.Columns.Add("tipo_arq", "Tipo_arq");
                tempDT.Columns.Add("chavefe", "Chave NFCe");
                tempDT.Columns.Add("cstat", "cstat");
                tempDT.Columns.Add("protocolo", "Protocolo");
                tempDT.Columns.Add("xMotivo", "xMotivo");
                tempDT.Columns.Add("status_arq", "Status_arq");

                return tempDT;
            }
            catch (Exception)
            {
                return null;
            }

        }
    }
}
