using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using EvneNex.DB;
using MySql.Data.MySqlClient;

namespace CydeRo
{
    /// <summary>
    /// Painel de Integrações CRM (--externopainelcrm): logs de integracao_logs do período, por
    /// nome de integração.
    /// </summary>
    public class PainelIntegracoes : Form
    {
        public DateTimePicker dtInicio;
        public DateTimePicker dtFim;
        public ComboBox cboNomeIntegracao;
        public Button btnPesquisar;
        public DataGridView dtgIntegracao;

        public PainelIntegracoes()
        {
            Text = "Painel de Integrações CRM";
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(900, 480);

            dtInicio = new DateTimePicker { Location = new Point(12, 12), Size = new Size(110, 21), Format = DateTimePickerFormat.Short };
            dtFim = new DateTimePicker { Location = new Point(130, 12), Size = new Size(110, 21), Format = DateTimePickerFormat.Short };
            cboNomeIntegracao = new ComboBox { Location = new Point(250, 12), Size = new Size(160, 21) };
            cboNomeIntegracao.Items.AddRange(new object[] { "", "EPROMO", "MELIUZ", "LECUPON", "BONDSCLUB", "RENNETRA" });
            btnPesquisar = new Button { Location = new Point(420, 10), Size = new Size(90, 25), Text = "Pesquisar" };
            dtgIntegracao = new DataGridView
            {
                Location = new Point(12, 44),
                Size = new Size(876, 424),
                Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right,
                ReadOnly = true,
                AllowUserToAddRows = false
            };
            Controls.AddRange(new Control[] { dtInicio, dtFim, cboNomeIntegracao, btnPesquisar, dtgIntegracao });
            btnPesquisar.Click += btnPesquisar_Click;
        }

        private void btnPesquisar_Click(object sender, EventArgs e)
        {
            string sql = "select * from integracao_logs where data between @inicio and @fim";
            if (cboNomeIntegracao.Text != "")
                sql += " and nome_integracao = @nome";
            sql += " order by data, id";

            var dt = new DataTable();
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand(sql, conn))
            {
                cmd.Parameters.AddWithValue("@inicio", dtInicio.Value.Date);
                cmd.Parameters.AddWithValue("@fim", dtFim.Value.Date);
                cmd.Parameters.AddWithValue("@nome", cboNomeIntegracao.Text);
                new MySqlDataAdapter(cmd).Fill(dt);
            }
            dtgIntegracao.DataSource = dt;
        }
    }
}
