using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Model.Processamentos.ProcessamentoRegistros.ImportacaoColetor;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using EvneNex.Model;

namespace CydeRo
{
    /// <summary>
    /// Importação Coletor - seleção: busca por filial e período os RVs a devolver ao coletor
    /// (por tipo de processamento), permite excluir linhas e confirma as restantes na grade de
    /// importação do painel. As regras ficam em ImportacaoColetorSelecionadoService.
    /// </summary>
    public class ImportacaoColetorSelecionado : Form
    {
        public ComboBox cboImportacaoFilial;
        public DateTimePicker dtImportacaoInicio;
        public DateTimePicker dtImportacaoFim;
        public CheckBox chkRVSemRelacionamento;
        public Button btnIncluir;
        public Button btnExcluir;
        public Button btnConfirmar;
        public DataGridView dgImportacaoColetorSelecionado;
        private readonly ImportacaoColetorSelecionadoService _service;

        public ImportacaoColetorSelecionado(FrmPainel formPainel)
        {
            Text = "Importação Coletor - Selecionar";
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(860, 420);

            cboImportacaoFilial = new ComboBox { Location = new Point(12, 12), Size = new Size(80, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            dtImportacaoInicio = new DateTimePicker { Location = new Point(100, 12), Size = new Size(105, 21), Format = DateTimePickerFormat.Short };
            dtImportacaoFim = new DateTimePicker { Location = new Point(212, 12), Size = new Size(105, 21), Format = DateTimePickerFormat.Short };
            chkRVSemRelacionamento = new CheckBox { Location = new Point(325, 12), Size = new Size(300, 21), Text = "RV Sem Relacionamento e pulo sequencial de CFe", Checked = true };
            btnIncluir = new Button { Location = new Point(640, 10), Size = new Size(70, 25), Text = "Incluir" };
            btnExcluir = new Button { Location = new Point(714, 10), Size = new Size(70, 25), Text = "Excluir" };
            btnConfirmar = new Button { Location = new Point(788, 10), Size = new Size(70, 25), Text = "Confirmar" };

            dgImportacaoColetorSelecionado = new DataGridView
            {
                Location = new Point(12, 44),
                Size = new Size(836, 364),
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                AllowUserToAddRows = false,
                RowHeadersVisible = false
            };
            // A coluna de seleção tem de ser a primeira (ValidarCamposExcluir lê Cells[0]).
            dgImportacaoColetorSelecionado.Columns.Add(new DataGridViewCheckBoxColumn { Name = "importacaoSelecionado", HeaderText = "", Width = 30 });
            foreach (var coluna in new[] {
                new[] { "importacaoFilial", "Filial" }, new[] { "importacaoData", "Data" }, new[] { "importacaoCaixa", "Caixa" },
                new[] { "importacaoRV", "RV" }, new[] { "importacaoValorTotal", "Valor Total" }, new[] { "importacaoCodigoColeta", "Cód. Coleta" },
                new[] { "importacaoIDProcessamento", "ID Proc." }, new[] { "importacaoTipoProcessamento", "Processamento" } })
            {
                dgImportacaoColetorSelecionado.Columns.Add(new DataGridViewTextBoxColumn { Name = coluna[0], HeaderText = coluna[1], ReadOnly = true });
            }
            dgImportacaoColetorSelecionado.Columns["importacaoIDProcessamento"].Visible = false;

            Controls.AddRange(new Control[] { cboImportacaoFilial, dtImportacaoInicio, dtImportacaoFim, chkRVSemRelacionamento,
                btnIncluir, btnExcluir, btnConfirmar, dgImportacaoColetorSelecionado });

            _service = new ImportacaoColetorSelecionadoService(this, formPainel);
            Load += ImportacaoColetorSelecionado_Load;
            btnIncluir.Click += btnIncluir_Click;
            btnExcluir.Click += btnExcluir_Click;
            btnConfirmar.Click += btnConfirmar_Click;
        }

        private void ImportacaoColetorSelecionado_Load(object sender, EventArgs e)
        {
            DataTable dt = BaseModel.ExecutaQueryDT("select emp_codigo from empresa order by emp_codigo");
            foreach (DataRow dr in dt.Rows)
                cboImportacaoFilial.Items.Add(dr["emp_codigo"]);
            if (cboImportacaoFilial.Items.Count > 0)
                cboImportacaoFilial.SelectedIndex = 0;
        }

        private void btnIncluir_Click(object sender, EventArgs e)
        {
            _service.listaColetorProcessamentos.Clear();
            if (chkRVSemRelacionamento.Checked)
                _service.listaColetorProcessamentos.Add(TipoProcImpColetorEnum.RVSemRelacionamento);

            if (_service.ValidarCamposIncluir())
                _service.ExecutarProcessamentos();
        }

        private void btnExcluir_Click(object sender, EventArgs e)
        {
            if (_service.ValidarCamposExcluir())
                _service.ExcluirRegistros();
        }

        private void btnConfirmar_Click(object sender, EventArgs e)
        {
            if (_service.ValidarCamposConfirmar())
                _service.ConfirmarRegistros();
        }
    }
}
