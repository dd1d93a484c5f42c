using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.Model;

namespace CydeRo
{
    /// <summary>
    /// Aviso de manutenções NFC-e (--avisomanutencaonfce): por filial e mês, quantos documentos
    /// estão pendentes, rejeitados, em contingência ou divergentes do RV, agrupados por motivo.
    /// Duplo clique numa linha abre o detalhamento (frmDetalheManutencao).
    /// </summary>
    public class AvisoManutencoesNFCe : Form
    {
        public ComboBox cboFilial;
        public DateTimePicker dtpMes;
        public CheckBox chkDivergenciaRV;
        public Button btnPesquisar;
        public DataGridView dtgOcorrencias;
        private string _tabDivergNfceRv = "";

        public AvisoManutencoesNFCe()
        {
            Text = "Aviso de Manutenções NFC-e";
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(760, 420);

            cboFilial = new ComboBox { Location = new Point(12, 12), Size = new Size(90, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            dtpMes = new DateTimePicker { Location = new Point(110, 12), Size = new Size(100, 21), Format = DateTimePickerFormat.Custom, CustomFormat = "MM/yyyy" };
            chkDivergenciaRV = new CheckBox { Location = new Point(220, 12), Size = new Size(170, 21), Text = "Divergências NFCe x RV" };
            btnPesquisar = new Button { Location = new Point(400, 10), Size = new Size(90, 25), Text = "Pesquisar" };
            dtgOcorrencias = new DataGridView
            {
                Location = new Point(12, 44),
                Size = new Size(736, 364),
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                ReadOnly = true,
                AllowUserToAddRows = false,
                SelectionMode = DataGridViewSelectionMode.FullRowSelect
            };
            Controls.AddRange(new Control[] { cboFilial, dtpMes, chkDivergenciaRV, btnPesquisar, dtgOcorrencias });

            Load += AvisoManutencoesNFCe_Load;
            btnPesquisar.Click += btnPesquisar_Click;
            dtgOcorrencias.CellDoubleClick += dtgOcorrencias_CellDoubleClick;
        }

        private void AvisoManutencoesNFCe_Load(object sender, EventArgs e)
        {
            DataTable dt = BaseModel.ExecutaQueryDT("select emp_codigo from empresa order by emp_codigo");
            foreach (DataRow dr in dt.Rows)
                cboFilial.Items.Add(new ClsItemData(Convert.ToString(dr["emp_codigo"]), Convert.ToInt32(dr["emp_codigo"])));
            if (cboFilial.Items.Count > 0)
                cboFilial.SelectedIndex = 0;
        }

        private void btnPesquisar_Click(object sender, EventArgs e)
        {
            if (!(cboFilial.SelectedItem is ClsItemData filial)) return;

            int empresa = Convert.ToInt32(filial.Valor);
            string ano = dtpMes.Value.Year.ToString();
            int mes = dtpMes.Value.Month;

            _tabDivergNfceRv = chkDivergenciaRV.Checked
                ? clsAvisoManutencoesNFCe.ProcessaDivergenciaNfceRv(empresa, ano, mes, Text)
                : "";

            string sql = clsAvisoManutencoesNFCe.RetornaConsultaGrid(empresa, ano, mes, _tabDivergNfceRv);
            if (sql == "" || !BaseModel.TabelaExiste("wslinear" + mes.ToString("00") + Util.Right(ano, 2) + "_arqs"))
            {
                dtgOcorrencias.DataSource = null;
                return;
            }
            dtgOcorrencias.DataSource = BaseModel.ExecutaQueryDT(sql);
        }

        private void dtgOcorrencias_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || !(cboFilial.SelectedItem is ClsItemData filial)) return;

            DataGridViewRow row = dtgOcorrencias.Rows[e.RowIndex];
            clsAvisoManutencoesNFCe.ExibirDetalhamento(
                Convert.ToInt32(row.Cells["codigo"].Value),
                Convert.ToInt32(row.Cells["codtipo"].Value),
                dtpMes.Value.Year,
                dtpMes.Value.Month,
                Convert.ToInt32(filial.Valor),
                _tabDivergNfceRv);
        }
    }
}
