using System;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Forms;

namespace CydeRo
{
    /// <summary>
    /// Relatórios de integração (--externorelintegracao): escolhe o relatório e o período e o
    /// abre no RelatorioView com os logs de integração do período.
    /// </summary>
    public class Relatorios : Form
    {
        public ComboBox cboRelatorio;
        public DateTimePicker dtInicial;
        public DateTimePicker dtFinal;
        public Button btnVisualizar;

        public Relatorios()
        {
            Text = "Relatório Integração";
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(420, 110);

            cboRelatorio = new ComboBox { Location = new Point(12, 12), Size = new Size(396, 21), DropDownStyle = ComboBoxStyle.DropDownList };
            cboRelatorio.Items.AddRange(new object[] { "S - Sintético", "A - Analítico", "ST - Sintético por Tipo", "AT - Analítico por Tipo", "Sdesc - Sintético Descontos" });
            cboRelatorio.SelectedIndex = 0;
            dtInicial = new DateTimePicker { Location = new Point(12, 44), Size = new Size(110, 21), Format = DateTimePickerFormat.Short };
            dtFinal = new DateTimePicker { Location = new Point(130, 44), Size = new Size(110, 21), Format = DateTimePickerFormat.Short };
            btnVisualizar = new Button { Location = new Point(318, 74), Size = new Size(90, 25), Text = "Visualizar" };
            Controls.AddRange(new Control[] { cboRelatorio, dtInicial, dtFinal, btnVisualizar });
            btnVisualizar.Click += btnVisualizar_Click;
        }

        private void btnVisualizar_Click(object sender, EventArgs e)
        {
            string tipo = cboRelatorio.Text.Split(' ')[0];
            using (var relatorio = new RelatorioView())
            {
                relatorio.tipoRelatorio = tipo;
                relatorio.dtInicial = dtInicial.Value.ToString("dd/MM/yyyy");
                relatorio.dtFinal = dtFinal.Value.ToString("dd/MM/yyyy");
                relatorio.nomeRelatorio = cboRelatorio.Text;
                relatorio.queryRelatorio = "select * from integracao_logs where data between '" + dtInicial.Value.ToString("yyyy-MM-dd") +
                                           "' and '" + dtFinal.Value.ToString("yyyy-MM-dd") + "' order by data, id";
                relatorio.ShowDialog(this);
            }
        }
    }
}
