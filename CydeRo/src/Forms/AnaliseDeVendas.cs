using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using CydeRo.Interfaces;
using CydeRo.Model;
using CydeRo.Model.AnaliseVendas;
using CydeRo.Properties;
using CydeRo.Services;
using EvneNex.Model;
using System.Threading.Tasks;

namespace CydeRo.Forms
{
    public partial class AnaliseDeVendas : Form
    {
        #region Campos Privados
        /// <summary>
        /// Every detail record of the day and caixa picked in dgvAnalisesDiaria, with no filter
        /// applied. AplicarFiltrosDetalhes rebuilds the detail grid from it, and the context menu
        /// looks records up in it by NrRv. A new search clears it, and so does each detail load.
        /// </summary>
        private List<DetalheCFeVsRvResultado> _detalhesOriginais = new List<DetalheCFeVsRvResultado>();
        /// <summary>
        /// Created in the constructor around _repository; the form makes its data calls through
        /// this service and only passes the repository to it.
        /// </summary>
        private readonly AnaliseVendasService _analiseVendasService;
        private readonly IAnaliseVendasRepository _repository;
        /// <summary>
        /// Filled by CarregarFiliaisAsync in the same order as the combo. It is null until that
        /// load finishes, so ConfigurarTelaPelosParametros needs it loaded first.
        /// </summary>
        private List<Filial> _filiaisDisponiveis;
        /// <summary>
        /// Caixa items of the current filial, replaced on each CarregarCaixasAsync call.
        /// </summary>
        private List<Caixa> _caixasDisponiveis;
        /// <summary>
        /// Last result returned by the service in ExecutarPesquisaAsync.
        /// </summary>
        private ResultadoAnaliseVendas _ultimoResultado;
        /// <summary>
        /// Set while code changes checkbox or caixa states, so the CheckedChanged and ItemCheck
        /// handlers return at once instead of cascading into each other or applying the filters
        /// again.
        /// </summary>
        private bool _atualizandoFiltroInterno = false;
        /// <summary>
        /// FrmPainel opened from the context menu, kept so that a visible one can be closed before
        /// a new one opens.
        /// </summary>
        private FrmPainel _painelWS;
        private Panel _loadingPanel;
        #endregion

        #region Construtor
        /// <summary>
        /// InitializeComponent must run first because InicializarTelaAsync works on the designer
        /// controls. InicializarTelaAsync is async void and is not awaited, so the constructor may
        /// return while filiais and caixas are still loading. Code that calls
        /// ConfigurarTelaPelosParametros or ExecutarPesquisaAsync right after construction may
        /// therefore run before _filiaisDisponiveis is filled.
        /// </summary>
        public AnaliseDeVendas()
        {
            InitializeComponent();
            
            // Inicializar o repository e service
            _repository = new AnaliseVendasRepository();
            _analiseVendasService = new AnaliseVendasService(_repository);
            
            InicializarTelaAsync();
        }
        #endregion

        #region Métodos de Inicialização
        /// <summary>
        /// Método assíncrono para inicialização da tela
        /// </summary>
        private async void InicializarTelaAsync()
        {
            // This async void method has no caller that could observe its exceptions, so errors
            // from every step, the awaited load included, end in TratarErro.
            try
            {
                ConfigurarDatasDefault();
                ConfigurarDataGridViews();
                AdicionarEventos();

                // The designer leaves both boxes unchecked, so these assignments raise their
                // CheckedChanged handlers, which check every individual filter box.
                // _detalhesOriginais is still empty at this point, so AplicarFiltrosDetalhes
                // returns at once and only a progress window opens and closes.
                chkTodosExibicao.Checked = true;
                chkTodosManutencao.Checked = true;
                
                await CarregarDadosIniciaisAsync();
            }
            catch (Exception ex)
            {
                TratarErro("Erro ao inicializar tela", ex);
            }
        }

        /// <summary>
        /// Wired to the form's Load event in the designer but empty; all start-up work runs from
        /// the constructor.
        /// </summary>
        private async void AnaliseDeVendas_Load(object sender, EventArgs e)
        {
        }
        #endregion

        #region Métodos Privados
        /// <summary>
        /// Configura as datas default para a tela
        /// </summary>
        private void ConfigurarDatasDefault()
        {
            // Período: hoje
            dtpDe.Value = DateTime.Today;
            // Both pickers start on today, which passes the order and same-month checks in
            // ValidarParametrosPesquisa.
            dtpAte.Value = DateTime.Today;
        }
        
        /// <summary>
        /// Configura a tela com parâmetros específicos vindos do FrmPainel
        /// </summary>
        /// <param name="parametros">Parâmetros para configurar a tela</param>
        public void ConfigurarTelaPelosParametros(ParametrosAnaliseVendas parametros)
        {
            // Atualizar controles de data
            dtpDe.Value = parametros.DataInicio;
            // Copies a ParametrosAnaliseVendas into the controls without running a search; a
            // caller that wants results then calls ExecutarPesquisaAsync. CaixasSelecionados is
            // not applied to clbCaixa. If no filial has the given code, FirstOrDefault yields
            // null, the combo is left with no selection, and ValidarParametrosPesquisa then
            // rejects the search.
            dtpAte.Value = parametros.DataFim;

            // Atualizar controles de flags
            chkPendenteManutencao.Checked = parametros.ApenasManutencaoPendente;

            // Ajustar o filtro "Todos exibição" se o parametro for para manutenção pendente
            if (parametros.ApenasManutencaoPendente == true)
            {
                // Unchecking raises ChkTodos_CheckedChanged, which clears Efetivos, Cancelados,
                // Inutilizados and NFCe Entrada Devol., so only the maintenance categories stay
                // visible. Checking chkPendenteManutencao above already leads here through its own
                // handler.
                chkTodosExibicao.Checked = false;
            }

            // Selecionar a filial correspondente ao codigo filial do parametro
            cmbFilial.SelectedItem = _filiaisDisponiveis.FirstOrDefault(f => f.Codigo == parametros.CodigoFilial);

        }

        /// <summary>
        /// Carrega os dados iniciais da tela
        /// </summary>
        private async Task CarregarDadosIniciaisAsync()
        {
            // ExibirCarregando disables Pesquisar during the load, and the finally re-enables it
            // even if a load throws. Both loaders catch and report their own errors.
            try
            {
                ExibirCarregando(true);

                // Carregar filiais
                await CarregarFiliaisAsync();

                // Carregar caixas da primeira filial
                if (_filiaisDisponiveis?.Any() == true)
                {
                    // Each caixa load clears and refills clbCaixa, so when loads overlap the list
                    // shown is the one from whichever load ends last.
                    await CarregarCaixasAsync(_filiaisDisponiveis.First().Codigo);
                }
            }
            finally
            {
                ExibirCarregando(false);
            }
        }
        
        /// <summary>
        /// Carrega as filiais disponíveis
        /// </summary>
        private async Task CarregarFiliaisAsync()
        {
            try
            {
                var filiais = await _analiseVendasService.ObterFiliaisParaSelecaoAsync();

                // Materialized once, so the combo and _filiaisDisponiveis hold the same Filial
                // instances, and ConfigurarTelaPelosParametros can select by reference.
                _filiaisDisponiveis = filiais.ToList();
                cmbFilial.Items.Clear();

                foreach (var filial in _filiaisDisponiveis)
                {
                    cmbFilial.Items.Add(filial);
                }

                // With an empty list the combo stays without a selection and no caixas are loaded.
                if (cmbFilial.Items.Count > 0)
                {
                    // Raises CmbFilial_SelectedIndexChanged, which also loads the caixas of this
                    // first filial.
                    cmbFilial.SelectedIndex = 0;
                }
            }
            catch (Exception ex)
            {
                // If the service call throws, the earlier list and combo items stay as they were.
                TratarErro("Erro ao carregar filiais", ex);
            }
        }
        
        /// <summary>
        /// Carrega os caixas disponíveis para uma filial
        /// </summary>
        /// <param name="codigoFilial">Código da filial</param>
        private async Task CarregarCaixasAsync(int codigoFilial)
        {
            try
            {
                var caixas = await _analiseVendasService.ObterCaixasParaSelecaoAsync(codigoFilial);

                _caixasDisponiveis = caixas.ToList();
                clbCaixa.Items.Clear();
                clbCaixa.Items.Add("Todos", true);
                foreach (var caixa in _caixasDisponiveis)
                {
                    clbCaixa.Items.Add(caixa, true);
                }
            }
            catch (Exception ex)
            {
                // A failed load leaves clbCaixa as it was before the call when the service throws.
                TratarErro("Erro ao carregar caixas", ex);
            }
        }
        
        /// <summary>
        /// Configura os DataGridViews
        /// </summary>
        private void ConfigurarDataGridViews()
        {
            // Configurar DataGridView de Análises Diárias
            ConfigurarAnalisesDiaria();

            // Configurar DataGridView de KPIs
            ConfigurarAnaliseCFeNFCeVersusRV();

            // Configurar Panel de Legenda / Informativo de Linha do DataGridView
            ConfigurarPainelLegenda();

            // Configurar painel de espera
            CarregarPainelLoading();
        }

        /// <summary>
        /// Configura a animação da imagem do painel de espera
        /// </summary>
        private void CarregarPainelLoading()
        {
            // On each repaint of pnlAguarde, UpdateFrames refreshes the wait GIF's current frame
            // and it is painted at the panel's top-left corner; a null image paints nothing.
            pnlAguarde.Paint += (s, e) =>
            {
                if (ptbAguardeGif.Image != null)
                {
                    ImageAnimator.UpdateFrames(ptbAguardeGif.Image);
                    e.Graphics.DrawImage(ptbAguardeGif.Image, Point.Empty);
                }
            };
        }

        /// <summary>
        /// Exibe ou fecha a janela de carregamento
        /// </summary>
        /// <param name="show">True para exibir carregamento</param>
        private void MostrarCarregando(bool show)
        {
            // Each show creates a new Carregamento and stores it in _carregamento, replacing any
            // window already held there. ExecutarPesquisaAsync and CarregarDetalheAsync keep their
            // own reference and compare it with the field when done, so the window they opened
            // still gets closed.
            if (show)
            {
                _carregamento = new Carregamento();
                _carregamento.lblMensagem.Text = "Carregando Registros...";
                // The counter starts at 0/100; AtualizarGridAnalise and AplicarFiltrosDetalhes
                // overwrite it with the value and maximum of PgrWait.
                _carregamento.lblQtd.Text = "0/100";
                _carregamento.Show();
                _carregamento.Activate();
                // Refresh paints the window at once, because the filtering that follows runs on
                // the UI thread and keeps it busy.
                _carregamento.Refresh();
            }
            else
            {
                // The null-conditional calls make a hide without a prior show do nothing; clearing
                // the field lets the next show start fresh.
                _carregamento?.Close();
                _carregamento?.Dispose();
                _carregamento = null;
            }
        }

        /// <summary>
        /// Builds the legend of pnlExibicao from a fixed list of text and color pairs; the designer
        /// keeps this panel hidden. Clearing first lets the method run again without duplicating
        /// labels.
        /// </summary>
        private void ConfigurarPainelLegenda()
        {
            pnlExibicao.Controls.Clear();

            // Held as dynamic so that Texto and Cor of the anonymous objects can be read in the
            // loop without a named type.
            var informativos = new List<dynamic>
            {
                new { Texto = "OK - Dias Sem Pendência", Cor = Color.LightGreen},
                new { Texto = "X - Dias Pendentes de Manutenção", Cor = Color.LightCoral },
                new { Texto = "Todos", Cor = Color.FromArgb(144, 238, 144)},
                new { Texto = "Cancelado", Cor = Color.FromArgb(173, 216, 230)},
                new { Texto = "Com Divergência", Cor = Color.FromArgb(255, 182, 193) },
                new { Texto = "Sem relacionado", Cor = Color.FromArgb(211, 211, 211) },
                new { Texto = "Divergência Total", Cor = Color.FromArgb(255, 0, 0) },
                new { Texto = "Divergência ICMS", Cor = Color.FromArgb(255, 0, 255) },
                new { Texto = "Duplicidade CFe/NFCe", Cor = Color.FromArgb(255, 255, 0) },
                new { Texto = "Inutilizados", Cor = Color.FromArgb(255, 255, 0) },
                new { Texto = "NFCe com RV Cancelado", Cor = Color.FromArgb(0, 255, 255) },
                new { Texto = "NFCe Entrada Devolução", Cor = Color.FromArgb(0, 255, 255) },
                new { Texto = "Rejeitados", Cor = Color.FromArgb(255, 69, 0) },
            };

            int yPosition = 5;
            foreach (var informativo in informativos)
            {
                // Text color follows the sum of the channels: red (255,0,0) sums 255, under 400,
                // and gets white text, while LightGreen (144,238,144) sums 526 and gets black
                // text.
                var lbl = new Label
                {
                    Text = informativo.Texto,
                    BackColor = informativo.Cor,
                    ForeColor = informativo.Cor.R + informativo.Cor.G + informativo.Cor.B < 400 ? Color.White : Color.Black,
                    Font = new Font("Microsoft Sans Serif", 6F, FontStyle.Regular),
                    Location = new Point(2, yPosition),
                    Size = new Size(126, 12),
                    BorderStyle = BorderStyle.FixedSingle,
                    TextAlign = ContentAlignment.MiddleLeft
                };

                pnlExibicao.Controls.Add(lbl);
                // Each label is 12 px tall and the next one starts 13 px lower, leaving a 1 px
                // gap, so the rows start at y = 5, 18, 31 and so on.
                yPosition += 13;
            }
        }

        /// <summary>
        /// Configura o DataGridView de Análises Diária
        /// </summary>
        private void ConfigurarAnalisesDiaria()
        {
            // Columns are built in code with AutoGenerateColumns off. AtualizarGridAnalise writes
            // to the Name values Data, PDV, EntDev and TotalNFCe, and
            // DgvAnalisesDiaria_SelectionChanged reads from them, so renaming one needs both
            // places changed.
            dgvAnalisesDiaria.Columns.Clear();
            dgvAnalisesDiaria.AutoGenerateColumns = false;
            dgvAnalisesDiaria.AllowUserToAddRows = false;
            dgvAnalisesDiaria.AllowUserToDeleteRows = false;
            dgvAnalisesDiaria.ReadOnly = true;
            // FullRowSelect makes SelectedRows hold the clicked day, which the selection handler
            // reads.
            dgvAnalisesDiaria.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dgvAnalisesDiaria.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            
            // Configurar aparência do cabeçalho
            dgvAnalisesDiaria.ColumnHeadersDefaultCellStyle.BackColor = Color.LightSteelBlue;
            dgvAnalisesDiaria.ColumnHeadersDefaultCellStyle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
            // Configurar aparência geral
            dgvAnalisesDiaria.EnableHeadersVisualStyles = false;
            dgvAnalisesDiaria.GridColor = Color.LightGray;
            dgvAnalisesDiaria.RowHeadersVisible = false;

            // Adicionar colunas
            dgvAnalisesDiaria.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "Data",
                HeaderText = "Data",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
                MinimumWidth = 80,
            });

            dgvAnalisesDiaria.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "PDV",
                HeaderText = "PDV",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
                MinimumWidth = 50,
            });

            // AtualizarGridAnalise writes these cells as strings already formatted with N2, so the
            // column format does not reformat them.
            dgvAnalisesDiaria.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "EntDev",
                HeaderText = "Ent. Dev.",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                FillWeight = 50F,
                DefaultCellStyle = new DataGridViewCellStyle { 
                    Alignment = DataGridViewContentAlignment.MiddleRight,
                    Format = "N2" // Duas casas decimais
                }
            });

            dgvAnalisesDiaria.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "TotalNFCe",
                HeaderText = "Total NFCe",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                FillWeight = 50F,
                DefaultCellStyle = new DataGridViewCellStyle { 
                    Alignment = DataGridViewContentAlignment.MiddleRight,
                    Format = "N2" // Duas casas decimais
                }
            });
        }
      
        /// <summary>
        /// Configura o DataGridView de KPIs
        /// </summary>
        private void ConfigurarAnaliseCFeNFCeVersusRV()
        {
            // Column order matters. dgv_SortCompare treats indexes 0 to 3 (NPCFeNFCe, Serie,
            // TotItens, TotalCFe) as numeric, and dgvAnaliseCFeNFCeVersusRV_MouseUp reads NrRV as
            // the last column, so inserting or moving a column affects both.
            dgvAnaliseCFeNFCeVersusRV.Columns.Clear();
            dgvAnaliseCFeNFCeVersusRV.AutoGenerateColumns = false;
            dgvAnaliseCFeNFCeVersusRV.AllowUserToAddRows = false;
            dgvAnaliseCFeNFCeVersusRV.AllowUserToDeleteRows = false;
            dgvAnaliseCFeNFCeVersusRV.ReadOnly = true;
            // FullRowSelect with multi-row selection lets the MouseUp handler act on several
            // records at once.
            dgvAnaliseCFeNFCeVersusRV.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dgvAnaliseCFeNFCeVersusRV.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            
            // Configurar aparência do cabeçalho
            dgvAnaliseCFeNFCeVersusRV.ColumnHeadersDefaultCellStyle.BackColor = Color.LightSteelBlue;
            dgvAnaliseCFeNFCeVersusRV.ColumnHeadersDefaultCellStyle.Font = new Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold);
            
            // Configurar aparência geral
            dgvAnaliseCFeNFCeVersusRV.EnableHeadersVisualStyles = false;
            dgvAnaliseCFeNFCeVersusRV.GridColor = Color.LightGray;
            dgvAnaliseCFeNFCeVersusRV.RowHeadersVisible = false;

            // Adicionar colunas
            // N° NFCe
            dgvAnaliseCFeNFCeVersusRV.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "NPCFeNFCe",
                HeaderText = "N° NFCe",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
                MinimumWidth = 100,
                ValueType = typeof(Int32)
            });

            // Série
            dgvAnaliseCFeNFCeVersusRV.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "Serie",
                HeaderText = "Série",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
                MinimumWidth = 60,
                ValueType = typeof(Int32)
            });

            // Total Itens
            dgvAnaliseCFeNFCeVersusRV.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "TotItens",
                HeaderText = "Tot. Itens",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                FillWeight = 20F,
                DefaultCellStyle = new DataGridViewCellStyle { 
                    Alignment = DataGridViewContentAlignment.MiddleRight,
                    Format = "N2" // Duas casas decimais
                },
                ValueType = typeof(Decimal)
            });

            // Total NFCe
            dgvAnaliseCFeNFCeVersusRV.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "TotalCFe",
                HeaderText = "Total NFCe",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                FillWeight = 20F,
                DefaultCellStyle = new DataGridViewCellStyle { 
                    Alignment = DataGridViewContentAlignment.MiddleRight,
                    Format = "N2" // Duas casas decimais
                },
                ValueType = typeof(Decimal)
            });

            // Número RV
            dgvAnaliseCFeNFCeVersusRV.Columns.Add(new DataGridViewTextBoxColumn
            {
                Name = "NrRV",
                HeaderText = "Nr. RV",
                AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
                FillWeight = 15F,
                ValueType = typeof(Int32)
            });
        }

        /// <summary>
        /// Adiciona caso necessario eventos aos controles
        /// </summary>
        private void AdicionarEventos()
        {
            // The grid raises SortCompare only when it is not data-bound; it qualifies here
            // because rows are added one by one rather than through a DataSource.
            dgvAnaliseCFeNFCeVersusRV.SortCompare += dgv_SortCompare;
            // Together with the Leave handler wired in the designer, this clears the detail
            // selection whenever the grid loses focus.
            dgvAnaliseCFeNFCeVersusRV.LostFocus += DgvAnaliseCFeNFCeVersusRV_LostFocus;
        }

        /// <summary>
        /// Limpa a seleção do DataGridView de KPIs quando o controle perde o foco
        /// </summary>
        private void DgvAnaliseCFeNFCeVersusRV_LostFocus(object sender, EventArgs e)
        {
            // Limpar a seleção da linha quando o DataGridView perde o foco
            dgvAnaliseCFeNFCeVersusRV.ClearSelection();
        }

        // ===== EVENTOS DOS CHECKBOXES DE FILTRO ==================

        /// <summary>
        /// Evento do checkbox "Todos" de exibição
        /// </summary>
        private void ChkTodos_CheckedChanged(object sender, EventArgs e)
        {
            if (_atualizandoFiltroInterno) return;

            // The window opened here supplies PgrWait and lblQtd to AplicarFiltrosDetalhes below,
            // so it must exist before those members are read.
            MostrarCarregando(true);
            try
            {
                // Set before the four boxes change, so each of their CheckedChanged events returns
                // at the guard instead of filtering four times; the finally clears it even if an
                // assignment throws.
                _atualizandoFiltroInterno = true;
                
                bool todosMarcados = chkTodosExibicao.Checked;

                chkEfetivos.Checked = todosMarcados;
                chkCancelado.Checked = todosMarcados;
                chkInutilizados.Checked = todosMarcados;
                chkNFCeEntradaDevolucao.Checked = todosMarcados;
            }
            finally
            {
                _atualizandoFiltroInterno = false;
            }
            // Filters run once, after all four boxes hold their new state.
            AplicarFiltrosDetalhes(_carregamento.PgrWait, _carregamento.lblQtd);
            dgvAnaliseCFeNFCeVersusRV.ClearSelection();
            MostrarCarregando(false);
        }

        /// <summary>
        /// Evento do checkbox "Todos" de manutenção
        /// </summary>
        private void chkTodosManutencao_CheckedChanged(object sender, EventArgs e)
        {
            // Same pattern as ChkTodos_CheckedChanged, applied to the three maintenance boxes.
            if (_atualizandoFiltroInterno) return;

            MostrarCarregando(true);
            try
            {
                _atualizandoFiltroInterno = true;
                
                bool todosMarcados = chkTodosManutencao.Checked;
                
                // Checking this while chkTodosExibicao is also checked makes
                // AplicarFiltrosDetalhes skip filtering and show every record.
                chkRejeitados.Checked = todosMarcados;
                chkDivergenciaTotal.Checked = todosMarcados;
                chkSemRelacionado.Checked = todosMarcados;
            }
            finally
            {
                _atualizandoFiltroInterno = false;
            }

            AplicarFiltrosDetalhes(_carregamento.PgrWait, _carregamento.lblQtd);
            dgvAnaliseCFeNFCeVersusRV.ClearSelection();

            MostrarCarregando(false);
        }

        /// <summary>
        /// Evento dos checkboxes de filtro individuais
        /// </summary>
        private void ChkFiltroIndividual_CheckedChanged(object sender, EventArgs e)
        {
            if (_atualizandoFiltroInterno) return;

            MostrarCarregando(true);

            // Verificar se todos os filtros individuais estão marcados
            // para atualizar o "Todos"
            if (chkCancelado.Checked && chkInutilizados.Checked && chkEfetivos.Checked && chkNFCeEntradaDevolucao.Checked)
            {
                _atualizandoFiltroInterno = true;
                chkTodosExibicao.Checked = true;
                _atualizandoFiltroInterno = false;
            }
            else
            {
                _atualizandoFiltroInterno = true;
                chkTodosExibicao.Checked = false;
                _atualizandoFiltroInterno = false;
            }


            // Same rule for chkTodosManutencao and its three maintenance boxes.
            if (chkSemRelacionado.Checked && chkRejeitados.Checked && chkDivergenciaTotal.Checked)
            {
                _atualizandoFiltroInterno = true;
                chkTodosManutencao.Checked = true;
                _atualizandoFiltroInterno = false;
            }
            else
            {
                _atualizandoFiltroInterno = true;
                chkTodosManutencao.Checked = false;
                _atualizandoFiltroInterno = false;
            }

            AplicarFiltrosDetalhes(_carregamento.PgrWait, _carregamento.lblQtd);
            dgvAnaliseCFeNFCeVersusRV.ClearSelection();

            MostrarCarregando(false);
        }

        /// <summary>
        /// Evento do botão Pesquisar
        /// </summary>
        private async void BtnPesquisar_Click(object sender, EventArgs e)
        {
            // Validation failures show their own message and return null; service or grid errors
            // reach TratarErro.
            try
            {
                await ExecutarPesquisaAsync();
            }
            catch (Exception ex)
            {
                TratarErro("Erro ao pesquisar", ex);
            }
        }
        
        /// <summary>
        /// Executa a pesquisa de análise
        /// </summary>
        public async Task<ResultadoAnaliseVendas> ExecutarPesquisaAsync(ParametrosAnaliseVendas parametros = null)
        {
            // Public so other code can run a search with its own ParametrosAnaliseVendas. The
            // screen controls are validated either way, even when parametros is supplied.
            Carregamento carregamento = null;
            try
            {
              // Validation runs before the progress window opens, so a rejected search shows only
              // its message box.
              if (!ValidarParametrosPesquisa())
                    return null;

                MostrarCarregando(true);
                // Keeps this call's own window. If another handler calls MostrarCarregando while
                // the service is awaited, _carregamento points elsewhere and the finally closes
                // this window directly.
                carregamento = _carregamento;

                // Criar parâmetros
                if (parametros == null) parametros = CriarParametrosAnalise();
                
                // Executar análise
                var resultado = await _analiseVendasService.ExecutarAnaliseAsync(parametros, carregamento.PgrWait, carregamento.lblQtd);
                
                _ultimoResultado = resultado;
                
                // Atualizar DataGridView
                AtualizarGridAnalise(resultado.Resultados, carregamento.PgrWait, carregamento.lblQtd);
                
                // Atualizar totalizadores
                AtualizarTotalizadores(resultado.Totalizadores);
                
                return resultado;
            }
            finally
            {
                // Closing through MostrarCarregando also clears the field, while closing the local
                // copy leaves the newer window in _carregamento alone. After a failed validation
                // carregamento is null: if no window is open both sides are null and
                // MostrarCarregando(false) does nothing, otherwise the null-conditional calls do
                // nothing.
                if (carregamento == _carregamento) MostrarCarregando(false);
                else { carregamento?.Close(); carregamento?.Dispose(); }
            }
        }
        
        /// <summary>
        /// Evento do botão Sair
        /// </summary>
        private void BtnSair_Click(object sender, EventArgs e)
        {
            Close();
        }
        
        /// <summary>
        /// Evento do botão Imprimir
        /// </summary>
        private void BtnImprimir_Click(object sender, EventArgs e)
        {
            try
            {
                MessageBox.Show("Funcionalidade de impressão será implementada.", "Informação", 
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Erro ao imprimir: {ex.Message}", "Erro",
                    MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }
        
        /// <summary>
        /// Evento quando muda a filial selecionada
        /// </summary>
        private async void CmbFilial_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The pattern match ignores a null selection, such as the one left when
            // ConfigurarTelaPelosParametros finds no matching code.
            try
            {
                if (cmbFilial.SelectedItem is Filial filialSelecionada)
                {
                    // Reloads clbCaixa with every caixa of the new filial checked, dropping the
                    // earlier checks.
                    await CarregarCaixasAsync(filialSelecionada.Codigo);
                }
            }
            catch (Exception ex)
            {
                TratarErro("Erro ao carregar caixas", ex);
            }
        }
        
        /// <summary>
        /// Evento quando seleciona uma linha no DataGridView de Análise Diária
        /// </summary>
        private async void DgvAnalisesDiaria_SelectionChanged(object sender, EventArgs e)
        {
            // Loads the detail grid for the first selected day row. The cells hold strings written
            // by AtualizarGridAnalise, so they are parsed back: "05/03/2024" through
            // DateTime.TryParse in the current culture, and PDV "007" to 7. A row whose cells are
            // not strings or do not parse is ignored.
            if (dgvAnalisesDiaria.SelectedRows.Count > 0)
            {
                string pdvStr;
                var selectedRow = dgvAnalisesDiaria.SelectedRows[0];
                if (!(selectedRow.Cells["Data"].Value is string dataStr) ||
                    (pdvStr = selectedRow.Cells["PDV"].Value as string) == null) return;

                if (!DateTime.TryParse(dataStr, out DateTime data) ||
                    !int.TryParse(pdvStr, out int caixa)) return;
                
                // Buscar filial selecionada
                if (!(cmbFilial.SelectedItem is Filial filialSelecionada)) return;
                
                // The filial is read from the combo when the row is selected, not taken from the
                // search that filled the grid, so changing the combo after a search makes later
                // detail loads use the new filial.
                try
                {
                    await CarregarDetalheAsync(data, filialSelecionada.Codigo, caixa);
                }
                catch (Exception ex)
                {
                    TratarErro("Erro ao carregar detalhes", ex);
                }
            }
        }
        #endregion

        #region Métodos de Apoio
        /// <summary>
        /// Valida os parâmetros de pesquisa
        /// </summary>
        /// <returns>True se válidos</returns>
        private bool ValidarParametrosPesquisa()
        {
            // Compares full DateTime values, time of day included.
            if (dtpDe.Value > dtpAte.Value)
            {
                ExibirMensagemErro("Data de início deve ser menor ou igual à data de fim.");
                return false;
            }

            // Same-month check on the MMyy text: 31/01/24 and 01/02/24 give 0124 and 0224 and are
            // rejected, while 01/01/24 and 31/01/24 both give 0124 and pass.
            if (dtpDe.Value.ToString("MMyy") != dtpAte.Value.ToString("MMyy"))
            {
                ExibirMensagemErro("Datas devem estar dentro do mesmo mês e ano");
                return false;
            }

            if (!(cmbFilial.SelectedItem is Filial))
            {
                ExibirMensagemErro("Selecione uma filial.");
                return false;
            }

            var caixasSelecionados = ObterCaixasSelecionados();
            if (!caixasSelecionados.Any())
            {
                ExibirMensagemErro("Selecione pelo menos um caixa.");
                return false;
            }

            return true;
        }
        
        /// <summary>
        /// Cria os parâmetros de análise a partir dos controles da tela
        /// </summary>
        /// <returns>Parâmetros de análise</returns>
        public ParametrosAnaliseVendas CriarParametrosAnalise()
        {
            // The cast throws when no Filial is selected, so this runs after
            // ValidarParametrosPesquisa, as ExecutarPesquisaAsync does.
            var filialSelecionada = (Filial)cmbFilial.SelectedItem;
            var caixasSelecionados = ObterCaixasSelecionados();

            // Date drops the time part of the pickers, so the range runs from midnight of each
            // day.
            return new ParametrosAnaliseVendas
            {
                DataInicio = dtpDe.Value.Date,
                DataFim = dtpAte.Value.Date,
                CodigoFilial = filialSelecionada.Codigo,
                CaixasSelecionados = caixasSelecionados,
                ApenasManutencaoPendente = chkPendenteManutencao.Checked
            };
        }
        
        /// <summary>
        /// Obtém a lista de códigos dos caixas selecionados
        /// </summary>
        /// <returns>Lista com códigos dos caixas selecionados</returns>
        private List<int> ObterCaixasSelecionados()
        {
            var caixasSelecionados = new List<int>();

            foreach (int idx in clbCaixa.CheckedIndices)
            {
                if (clbCaixa.Items[idx] is Caixa caixa)
                {
                    caixasSelecionados.Add(caixa.Numero);
                }
            }

            return caixasSelecionados;
        }

        /// <summary>
        /// Atualiza o DataGridView com os resultados da análise
        /// </summary>
        /// <param name="resultados">Resultados da análise</param>
        private void AtualizarGridAnalise(List<AnaliseVendasResultado> resultados, ProgressBar progressBar, Label lblProgress)
        {
            // Clears the detail grid and its records too, since they belong to a day of the previous result.
            dgvAnaliseCFeNFCeVersusRV.Rows.Clear();
            _detalhesOriginais.Clear();
            dgvAnalisesDiaria.Rows.Clear();
            // Maximum becomes the number of daily rows, but Value is not reset here, so the count
            // continues from wherever the service left the bar.
            progressBar.Maximum = resultados.Count();
            foreach (var resultado in resultados)
            {
                // Assigning a Value above Maximum throws, so the step stops at the top.
                if (progressBar.Value < progressBar.Maximum) progressBar.Value++;
                lblProgress.Text = $"{progressBar.Value}/{progressBar.Maximum}";
                // Refresh repaints the counter while the loop keeps the UI thread busy.
                lblProgress.Refresh();

                int rowIndex = dgvAnalisesDiaria.Rows.Add();
                // Written as text in the format that DgvAnalisesDiaria_SelectionChanged parses
                // back; caixa 7 becomes "007".
                dgvAnalisesDiaria.Rows[rowIndex].Cells["Data"].Value = resultado.Data.ToString("dd/MM/yyyy");
                dgvAnalisesDiaria.Rows[rowIndex].Cells["PDV"].Value = resultado.Caixa.ToString("000");
                dgvAnalisesDiaria.Rows[rowIndex].Cells["TotalNFCe"].Value = resultado.Valor.ToString("N2");
                dgvAnalisesDiaria.Rows[rowIndex].Cells["EntDev"].Value = resultado.EntradaDevolucao.ToString("N2");

                // Days with a divergence are painted red and the others light blue, matching the
                // legend squares panel4 and panel3.
                if (resultado.HasDivergencia())
                {
                    dgvAnalisesDiaria.Rows[rowIndex].DefaultCellStyle.BackColor = Color.Red;
                    dgvAnalisesDiaria.Rows[rowIndex].DefaultCellStyle.ForeColor = Color.Black;
                }
                else
                {
                    dgvAnalisesDiaria.Rows[rowIndex].DefaultCellStyle.BackColor = Color.LightBlue;
                    dgvAnalisesDiaria.Rows[rowIndex].DefaultCellStyle.ForeColor = Color.Black;
                }
            }
            // Leaves no day selected; the SelectionChanged this raises finds no selected rows and
            // loads nothing, so the detail grid stays empty until the user picks a day.
            dgvAnalisesDiaria.ClearSelection();
        }
        
        /// <summary>
        /// Atualiza os totalizadores
        /// </summary>
        /// <param name="totalizadores">Totalizadores da análise</param>
        private void AtualizarTotalizadores(TotalizadoresAnalise totalizadores)
        {
            // Each total is shown with N2 in the current culture.
            txtTotalizacao.Text = totalizadores.TotalGeral.ToString("N2");
            txtEntradaDevolucao.Text = totalizadores.TotalEntradaDevolucao.ToString("N2");
            txtLiquido.Text = totalizadores.TotalLiquido.ToString("N2");
        }
        
        /// <summary>
        /// Exibe ou oculta indicador de carregamento
        /// </summary>
        /// <param name="carregando">True para exibir carregamento</param>
        private void ExibirCarregando(bool carregando)
        {
            // Unlike MostrarCarregando, this opens no progress window; it only disables Pesquisar,
            // changes its caption and swaps the cursor, and the initial load uses it.
            btnPesquisar.Enabled = !carregando;
            btnPesquisar.Text = carregando ? "Carregando..." : "Pesquisar";
            
            // Cursor de espera
            Cursor = carregando ? Cursors.WaitCursor : Cursors.Default;
        }
        
        /// <summary>
        /// Exibe mensagem de sucesso
        /// </summary>
        /// <param name="mensagem">Mensagem a exibir</param>
        private void ExibirMensagemSucesso(string mensagem)
        {
            MessageBox.Show(mensagem, "Sucesso", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
        
        /// <summary>
        /// Exibe mensagem de erro
        /// </summary>
        /// <param name="mensagem">Mensagem a exibir</param>
        private void ExibirMensagemErro(string mensagem)
        {
            MessageBox.Show(mensagem, "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        
        /// <summary>
        /// Trata erros de execução com exibição e log
        /// </summary>
        /// <param name="mensagem">Mensagem de erro</param>
        /// <param name="ex">Exceção ocorrida</param>
        private void TratarErro(string mensagem, Exception ex)
        {
            // Shows ex.Message after the context prefix, as in "Erro ao carregar caixas: ...", and
            // logs the same text under the form's Name.
            string mensagemCompleta = $"{mensagem}: {ex.Message}";
            ExibirMensagemErro(mensagemCompleta);
            EvneNex.Util.CriarLog(mensagemCompleta, this.Name, "");
        }

        /// <summary>
        /// Carrega um DataGridView com detalhes CFe Vs RV filtrados por Data e Caixa selecionado
        /// </summary>
        private async Task CarregarDetalheAsync(DateTime data, int codigoFilial, int caixa)
        {
            Carregamento carregamento = null;
            try
            {
                // Follows the same own-window pattern as ExecutarPesquisaAsync.
                MostrarCarregando(true);
                carregamento = _carregamento;
                await Task.Delay(100); // Permitir UI processar loading

                // Cleared before the await, so a failed load leaves an empty grid instead of the
                // records of the day shown before.
                _detalhesOriginais.Clear();
                dgvAnaliseCFeNFCeVersusRV.Rows.Clear();
                
                // Obter detalhes do service
                var detalhes = await _analiseVendasService.ObterDetalheAnaliseAsync(data, codigoFilial, caixa);
                
                // Salvar dados originais para filtragem posterior
                _detalhesOriginais = detalhes.ToList();
                
                // Resetar ProgressBar
                carregamento.PgrWait.Value = 0;
                // Value goes back to 0 so the counter starts fresh; AplicarFiltrosDetalhes
                // replaces this Maximum with the filtered count.
                carregamento.PgrWait.Maximum = detalhes.Count();
                
                // Aplicar filtros e popular a grid
                AplicarFiltrosDetalhes(carregamento.PgrWait, carregamento.lblQtd);
                // Leaves no detail row selected after the grid is filled.
                dgvAnaliseCFeNFCeVersusRV.ClearSelection();

            }
            finally
            {
                // Same closing rule as in ExecutarPesquisaAsync.
                if (carregamento == _carregamento) MostrarCarregando(false);
                else { carregamento?.Close(); carregamento?.Dispose(); }
            }
        }
                
        /// <summary>
        /// Aplica os filtros locais e exibe os detalhes no DataGridView
        /// </summary>
        private void AplicarFiltrosDetalhes(ProgressBar progressBar, Label lblProgress)
        {
            // With no records nothing changes: the grid and txtTotalizacaoDetalhes keep their
            // content, and the progress bar is left as it is.
            if (_detalhesOriginais == null || _detalhesOriginais.Count == 0)
                return;

            // 1. Suspende layout para otimizar rendering
            dgvAnaliseCFeNFCeVersusRV.SuspendLayout();
            dgvAnaliseCFeNFCeVersusRV.Rows.Clear();
            // Filtrar dados em memória: exibe o registro se pertencer a alguma categoria marcada
            var detalhesFiltrados = (chkTodosExibicao.Checked && chkTodosManutencao.Checked) ? _detalhesOriginais : _detalhesOriginais.Where(det => (
                    (chkCancelado.Checked && det.CodSit == 2) ||
                    (chkEfetivos.Checked && !(det.CodSit == 2 || det.CodSit == 5 ||
                        det.DivergRejeicao == 1 || det.EntDevolucao == 1 ||
                        det.DivergPis == 1 || det.DivergTrib == 1 ||
                        det.DivergCfeFaltante == 1)) ||
                    (chkInutilizados.Checked && det.CodSit == 5) ||
                    (chkRejeitados.Checked && det.DivergRejeicao == 1) ||
                    (chkDivergenciaTotal.Checked && (det.DivergPis == 1 || det.DivergTrib == 1)) ||
                    (chkNFCeEntradaDevolucao.Checked && det.EntDevolucao == 1) ||
                    (chkSemRelacionado.Checked && det.DivergCfeFaltante == 1)
                ));

            // When filtering applies, the query is lazy, so Sum, Count and the loop each run it
            // again against the same checkbox states. The total includes records that
            // AdicionarDetalheNaGrid then leaves out, those with DivergCfeFaltante 0 and no
            // CodSit.
            txtTotalizacaoDetalhes.Text = detalhesFiltrados.Sum(x => x.Valor)?.ToString("N2");

            // Atualizar máximo do ProgressBar baseado nos filtros aplicados
            progressBar.Maximum = detalhesFiltrados.Count();
            
            // Popular DataGridView com dados filtrados
            foreach (var det in detalhesFiltrados)
            {
                // Same bounded step as in AtualizarGridAnalise.
                if (progressBar.Value < progressBar.Maximum) progressBar.Value++;
                lblProgress.Text = $"{progressBar.Value}/{progressBar.Maximum}";
                lblProgress.Refresh();

                AdicionarDetalheNaGrid(det);
            }

            // 2. Retoma layout e executa um único rendering
            dgvAnaliseCFeNFCeVersusRV.ResumeLayout();
        }
        
        /// <summary>
        /// Adiciona um detalhe na grid KPIs
        /// </summary>
        private void AdicionarDetalheNaGrid(DetalheCFeVsRvResultado det)
        {
            // A record with no faltante flag and no CodSit gets no row.
            if (det.DivergCfeFaltante == 0 && !det.CodSit.HasValue)
                return;

            // A faltante record gets a placeholder row with "Faltante" in the four NFCe columns
            // and only its RV number. dgv_SortCompare therefore falls back to text comparison for
            // these cells, and the MouseUp handler can still read NrRV.
            if (det.DivergCfeFaltante == 1)
            {
                int rowManual = dgvAnaliseCFeNFCeVersusRV.Rows.Add();
                var rowManualGrid = dgvAnaliseCFeNFCeVersusRV.Rows[rowManual];

                rowManualGrid.Cells["NPCFeNFCe"].Value = "Faltante";
                rowManualGrid.Cells["Serie"].Value = "Faltante";
                rowManualGrid.Cells["TotalCFe"].Value = "Faltante";
                rowManualGrid.Cells["TotItens"].Value = "Faltante";
                rowManualGrid.Cells["NrRV"].Value = det.NrRv;

                rowManualGrid.DefaultCellStyle.BackColor = Color.White;
                rowManualGrid.DefaultCellStyle.ForeColor = Color.Black;
                // The bold font is built from the grid's font, and the method returns before the
                // color rules below.
                rowManualGrid.DefaultCellStyle.Font = new Font(dgvAnaliseCFeNFCeVersusRV.Font, FontStyle.Bold);
                return;
            }

            int rowIndex = dgvAnaliseCFeNFCeVersusRV.Rows.Add();
            var row = dgvAnaliseCFeNFCeVersusRV.Rows[rowIndex];

            row.Cells["NPCFeNFCe"].Value = det.NumCFe;
            row.Cells["Serie"].Value = det.Serie;
            row.Cells["TotalCFe"].Value = det.Valor;

            // Valor Total de Itens (PIS/TRIB p/ fins de auditoria)
            decimal vlrPisTrib = Math.Min(det.VlrPis ?? 0, det.VlrTrib ?? 0);
            // TotItens shows the smaller of VlrPis and VlrTrib, with a null counting as 0: VlrPis
            // 10.50 and VlrTrib 12.00 give 10.50, and VlrPis 10.50 with VlrTrib null gives 0.
            row.Cells["TotItens"].Value = vlrPisTrib;

            row.Cells["NrRV"].Value = det.NrRv;

            // Cor default linha
            row.DefaultCellStyle.BackColor = Color.LightSteelBlue;
            // Light steel blue with black text stays for records that match none of the branches
            // below.
            row.DefaultCellStyle.ForeColor = Color.Black;

            // Cores conforme diverg., são disjuntos, mas não recuperam atributos fonte, negrito, etc
            if (det.DivergRejeicao == 1)
            {
                // The order of these branches sets precedence when several flags hold: rejection
                // first, then PIS/TRIB divergence, entrada devolução, cancelado and inutilizado. A
                // record that is both rejected and cancelled is painted as rejected.
                row.DefaultCellStyle.BackColor = Color.FromArgb(255, 128, 128);
            }
            else if (det.DivergPis == 1 || det.DivergTrib == 1)
            {
                row.DefaultCellStyle.BackColor = Color.Red;
                row.DefaultCellStyle.ForeColor = Color.White;
            }
            else if (det.EntDevolucao == 1)
            {
                row.DefaultCellStyle.BackColor = Color.Cyan;
            }
            else if (det.CodSit.HasValue && det.CodSit.Value == 2) // Cancelado
            {
                row.DefaultCellStyle.BackColor = Color.White;
                row.DefaultCellStyle.ForeColor = Color.Red;
                row.DefaultCellStyle.Font = new Font(dgvAnaliseCFeNFCeVersusRV.Font, FontStyle.Bold);
                return;
            }
            else if (det.CodSit.HasValue && det.CodSit.Value == 5) // Inutilizado
            {
                row.DefaultCellStyle.BackColor = Color.FromArgb(192, 192, 0);
                return;
            }
        }

        #endregion

        #region Métodos dgvAnaliseCFeNFCeVersusRV_CellClick
        // ===== EVENTOS

        private void clbCaixa_Click(object sender, EventArgs e)
        {

        }

        private void clbCaixa_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            var clb = (CheckedListBox)sender;
            if (!clb.IsHandleCreated) return;
            if (_atualizandoFiltroInterno) return;
            string itemName = clb.Items[e.Index].ToString();
            bool willBeChecked = (e.NewValue == CheckState.Checked);

            // Lógica para "Todos" - SE ESTA MARCADO DISPARA ACIONAMENTO DOS DEMAIS
            if (itemName == "Todos" && willBeChecked != false)
            {
                clb.BeginInvoke((MethodInvoker)(() =>
                {
                    for (int i = 0; i < clb.Items.Count; i++)
                    {
                        if (i != e.Index)
                            clb.SetItemChecked(i, true);
                    }
                }));
            }
            else if (itemName == "Todos" && willBeChecked == false)
            {
                clb.BeginInvoke((MethodInvoker)(() =>
                {
                    for (int i = 0; i < clb.Items.Count; i++)
                    {
                        if (i != e.Index)
                            clb.SetItemChecked(i, false);
                    }
                }));
            }
            else if (itemName != "Todos" && willBeChecked == false)
            {
                clb.BeginInvoke((MethodInvoker)(() =>
                {
                    _atualizandoFiltroInterno = true;
                    clb.SetItemChecked(0, false);
                    _atualizandoFiltroInterno = false;
                    clb.SetItemChecked(e.Index, willBeChecked);
                }));
            }

            // casos “normais”: postergar para o próximo ciclo seguro
            else
            {
                // Remaining case: a caixa being checked.
                clb.BeginInvoke((MethodInvoker)(() =>
                        clb.SetItemChecked(e.Index, willBeChecked)));
            }
        }



        /// <summary>
        /// Ordenar de forma nativa as LOCs, Data, RV
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dgv_SortCompare(object sender, DataGridViewSortCompareEventArgs e)
        {
            // Ordena numericamente as colunas 0 a 3
            int[] numericCols = { 0, 1, 2, 3 };
            // Columns 0 to 3 hold numbers. Parsing both values as decimal sorts 9 before 10, where
            // a text comparison would put "10" first. If either side fails to parse, such as a
            // "Faltante" cell, that pair falls back to string.Compare; other columns keep the
            // grid's default comparison.
            if (numericCols.Contains(e.Column.Index))
            {
                bool ok1 = decimal.TryParse(e.CellValue1?.ToString(), out decimal v1);
                bool ok2 = decimal.TryParse(e.CellValue2?.ToString(), out decimal v2);
                if (ok1 && ok2)
                {
                    e.SortResult = v1.CompareTo(v2);
                }
                else
                {
                    e.SortResult = string.Compare(
                        e.CellValue1?.ToString(),
                        e.CellValue2?.ToString()
                    );
                }

                // Handled makes the grid use SortResult instead of its own comparison.
                e.Handled = true;
            }
        }

        private void dgvAnaliseCFeNFCeVersusRV_SelectionChanged(object sender, EventArgs e)
        {

        }

        private void dgvAnaliseCFeNFCeVersusRV_CellClick(object sender, DataGridViewCellEventArgs e)
        {

        }

        /// <summary>
        /// Manutenção seleção de RV sendo processados
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dgvAnaliseCFeNFCeVersusRV_MouseUp(object sender, MouseEventArgs e)
        {
            // Runs on every mouse release over the grid, left or right button, and does nothing
            // when no row is selected.
            var selRows = dgvAnaliseCFeNFCeVersusRV.SelectedRows;
            if (selRows.Count <= 0) return;

            // The menu images come from FrmPainel's resources.
            var resources = new ComponentResourceManager(typeof(FrmPainel));

            // captura os NrRv das linhas selecionadas (última coluna do GRID)
            var selectedNums = selRows
                .Cast<DataGridViewRow>()
                .Select(row => Convert.ToInt32(row.Cells[dgvAnaliseCFeNFCeVersusRV.ColumnCount - 1].Value))
                .ToList();
            
            // NrRV is read from the last column, and Convert.ToInt32 turns a null cell into 0.
            // Every record in _detalhesOriginais with a matching RV is taken, filtered-out ones
            // included, so a hidden record that shares an RV with a selected row joins the action.
            var cfesFiltradas = _detalhesOriginais
                .Where(x => selectedNums.Contains(x.NrRv.Value))
                .ToList();

            // Montar itens do menu de contexto com os registros selecionados na TAG
            ctxMenuDetalhesRegistro.Items.Clear();

            // Without the negation the test reads: DivergCfeFaltante is 1, or DivergPis is 1, or
            // DivergTrib is 1, and it must hold for every record. A single effective record in the
            // selection hides the Recriar XML item.
            if (cfesFiltradas.Count(x => !(x.DivergCfeFaltante != 1 && x.DivergPis != 1) || x.DivergTrib == 1) == cfesFiltradas.Count)
            {
                string sMenu = "(PDV) Recriar XML";
                // Two records with RVs 10 and 12 give "(PDV) Recriar XMLs para os RVs: 10,12"; a
                // single record keeps the short text.
                if (cfesFiltradas.Count > 1) sMenu += "s para os RVs: " + string.Join(",", cfesFiltradas.Select(x => x.NrRv));
                // The record list travels in Tag, so the click handler works on the rows selected
                // now even if the selection is cleared when the grid loses focus.
                var miRecriarXml1 = new ToolStripMenuItem(sMenu)
                {
                    Image = (Image)resources.GetObject("recriarXMLPDVToolStripMenuItem1.Image"),
                    Tag = cfesFiltradas
                };

                miRecriarXml1.Click += OnRecriarXmlMenuItemClick;
                ctxMenuDetalhesRegistro.Items.Add(miRecriarXml1);
            }

            // Offered only when no selected record has DivergCfeFaltante 1;
            // VisualizarWsmenuItem_Click reads NumCFe from every record.
            if (cfesFiltradas.Count(x => x.DivergCfeFaltante == 1) == 0)
            {
                var miVisualizarWs = new ToolStripMenuItem("Visualizar registros no Painel WS")
                {
                    Image = Resources.xml,
                    Tag = cfesFiltradas
                };

                miVisualizarWs.Click += VisualizarWsmenuItem_Click;
                ctxMenuDetalhesRegistro.Items.Add(miVisualizarWs);
            }

            // Both items can be absent, for example when an effective record is selected together
            // with a faltante one; then no menu opens.
            if (ctxMenuDetalhesRegistro.Items.Count < 1) return;

            // The menu opens at the screen position of the mouse pointer.
            ctxMenuDetalhesRegistro.Show(Cursor.Position);
        }

        /// <summary>
        /// Acionar o FrmPainel com pesquisa parametrizada com o registro clicado
        /// </summary>
        private void VisualizarWsmenuItem_Click(object sender, EventArgs e)
        {
            if (!(sender is ToolStripMenuItem miVisualizarWs) ||
                !(miVisualizarWs.Tag is List<DetalheCFeVsRvResultado> cfesFiltradas)) return;

            // FrmPainel receives a range, not a list: NFCe 101, 105 and 103 sort to 101..105,
            // which also covers 102 and 104 where they exist.
            var nNFCeList = cfesFiltradas.Select(x => x.NumCFe.Value).ToList();
            nNFCeList.Sort();

            // The dates come from the first record, since every record was loaded by
            // CarregarDetalheAsync for one day. The filial number is parsed from the combo's text,
            // so that text must be numeric.
            var mMetEx = new mdlMetodosExternos()
            {
                DataInicio = cfesFiltradas.Select(x => x.Data).First(),
                DataFim = cfesFiltradas.Select(x => x.Data).First(),
                TipoPesquisa = -1,
                Filial = int.Parse(cmbFilial.Text),
                Reprocessar = false,
                ParametroExterno = "",
                NumNfceInicio = nNFCeList.First(),
                NumNfceFim = nNFCeList.Last()
            };

            mMetEx.numRegistros = 19;
            // An open panel is closed and disposed before the new one replaces it; a hidden one is
            // only replaced in the field.
            if (_painelWS?.Visible == true)
            {
                _painelWS.Close();
                _painelWS.Dispose();
                _painelWS = null;
            }
            _painelWS = new FrmPainel(mMetEx);
            // Show rather than ShowDialog, so this form stays usable while the panel is open.
            _painelWS.Show();
        }

        /// <summary>
        /// Acionar serviço WS.EXE com os registros de CFe selecionados
        /// </summary>
        private void OnRecriarXmlMenuItemClick(object sender, EventArgs e)
        {
            if (!(sender is ToolStripMenuItem miRecriarXml) ||
                !(miRecriarXml.Tag is List<DetalheCFeVsRvResultado> cfesFiltradas)) return;

            dynamic erroReturn = null;
            dynamic msgReturn = null;

            // The request targets one loja, one caixa and one day, taken from the combo text and
            // the first record.
            var wsFiltros = new WSFiltros();
            wsFiltros.caixa.Clear();
            wsFiltros.loja = cmbFilial.Text;
            wsFiltros.caixa.Add(cfesFiltradas.Select(x => x.Caixa).First());
            wsFiltros.tipoConsulta = 1;
            // dataFinal equals dataInicio, so the request covers a single day written as
            // yyyy-MM-dd.
            wsFiltros.dataInicio = cfesFiltradas.Select(x => x.Data).First().ToString("yyyy-MM-dd");
            wsFiltros.dataFinal = wsFiltros.dataInicio;

            // Sorted ascending, because ListaEhSequencial and the start and end of each range
            // depend on order.
            var rvList = cfesFiltradas.Select(x => x.NrRv.Value).ToList();
            rvList.Sort();

            // The wait message opens before any request, and every path below sets FecharAguarde
            // before it shows a message box.
            clsGeralPainel.MensagemAguarde(this, "Aguarde, processando...", 0);

            // Example: RVs 3, 4 and 5 go in one request for 3..5, while RVs 7, 3, 4 and 5 sort to
            // 3, 4, 5, 7 and are sent as 3..5 and 7..7.
            bool bSequencial = ListaEhSequencial(rvList);
            if (bSequencial)
            {
                wsFiltros.numeroInicial = rvList.First();
                wsFiltros.numeroFinal = rvList.Last();

                // The outcome comes back through the ref dynamic values; a non-null erroReturn
                // with a cStat counts as failure, and its cStat and xMotivo are shown.
                clsGeralPainel.WsProcessarManutencaoRegistros(wsFiltros, ref erroReturn, ref msgReturn, tipoManutencaoRegistros.RecriarXMLFaltante, TipoExecProcessamento.Manual);
                clsGeralPainel.FecharAguarde = true;

                if (erroReturn != null && erroReturn.cStat != null)
                {
                    string sMessage = "Não foi possível executar o comando.\n";
                    sMessage += "Retorno: " + erroReturn.cStat + " - " + erroReturn.xMotivo;
                    MessageBox.Show(sMessage, "Analise de Vendas", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return;
                }
                else
                {
                    MessageBox.Show("Um comando para execução do processamento foi enviado ao Serviço CydeRo. Será necessário monitorar o GRID para acompanhamento dos registros processados.", "Analise De Vendas", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            else
            {
                // One request per contiguous group. The first failure stops the loop, so the
                // groups after it are not sent while those before it already were.
                var listaQuebrada = QuebrarEmSequencias(rvList);
                foreach (var seqGroup in listaQuebrada)
                {
                    wsFiltros.numeroInicial = seqGroup.First();
                    wsFiltros.numeroFinal = seqGroup.Last();

                    clsGeralPainel.WsProcessarManutencaoRegistros(wsFiltros, ref erroReturn, ref msgReturn, tipoManutencaoRegistros.RecriarXMLFaltante, TipoExecProcessamento.Manual);
                    if (erroReturn != null && erroReturn.cStat != null)
                    {
                        clsGeralPainel.FecharAguarde = true;

                        string sMessage = "Não foi possível executar o comando.\n";
                        sMessage += "Retorno: " + erroReturn.cStat + " - " + erroReturn.xMotivo;
                        MessageBox.Show(sMessage, "Analise de Vendas", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return;
                    }
                }

                clsGeralPainel.FecharAguarde = true;
                MessageBox.Show("Um comando para execução do processamento foi enviado ao Serviço CydeRo. Será necessário monitorar o GRID para acompanhamento dos registros processados.", "Analise De Vendas", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }
        
        // verifica se a rvList é contínua
        private bool ListaEhSequencial(List<int> numeros)
        {
            // Expects an ascending list; a null, empty or single-item list counts as sequential. A
            // repeated RV breaks the run: 3, 3, 4 fails at the second 3.
            if (numeros == null || numeros.Count <= 1) return true;
            for (int i = 1; i < numeros.Count; i++)
            {
                if (numeros[i] != numeros[i - 1] + 1)
                    return false;
            }
            return true;
        }
        
        // quebra a lista em sub‐listas contíguas
        private List<List<int>> QuebrarEmSequencias(List<int> numeros)
        {
            // Sorts the caller's list in place. A repeated number starts a new group, so 3, 3, 4
            // becomes [3] and [3, 4], and RV 3 is sent twice.
            var grupos = new List<List<int>>();
            if (numeros == null || numeros.Count == 0)
                return grupos;

            numeros.Sort(); // além de verificar se é sequencial, quebrar em grupos de segmentos faz o mesmo 
                            // porque muda de grupo quando entra em não sequencial

            var grupoAtual = new List<int> { numeros[0] };
            for (int i = 1; i < numeros.Count; i++)
            {
                if (numeros[i] == numeros[i - 1] + 1)
                {
                    grupoAtual.Add(numeros[i]);
                }
                else
                {
                    grupos.Add(grupoAtual);
                    grupoAtual = new List<int> { numeros[i] };
                }
            }
            grupos.Add(grupoAtual); // adiciona o último grupo

            return grupos;
        }


        /// <summary>
        /// Deselect Linhas no KPIs / CFe Vs RV
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void dgvAnaliseCFeNFCeVersusRV_Leave(object sender, EventArgs e)
        {
            // Wired in the designer; clears the detail selection when focus moves to another
            // control.
            dgvAnaliseCFeNFCeVersusRV.ClearSelection();
        }

        #endregion

        /// <summary>
        /// Checking this box unchecks chkTodosExibicao, whose handler then clears the four exibição
        /// boxes; unchecking it restores nothing.
        /// </summary>
        private void chkPendenteManutencao_CheckedChanged(object sender, EventArgs e)
        {
            if (chkPendenteManutencao.Checked == true) chkTodosExibicao.Checked = false;
        }
    }
}
