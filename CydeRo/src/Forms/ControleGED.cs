using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using EvneNex.DB;
using MySql.Data.MySqlClient;

namespace CydeRo
{
    /// <summary>
    /// Controle GED: documentos do mês ainda não enviados ao GED (idGED &lt;= 0, autorizados,
    /// cancelados ou inutilizados), como o filtro "Pendente GED" do monitor. Filial e caixa 0
    /// são todos; mês 0 é o mês corrente.
    /// </summary>
    public class ControleGED : Form
    {
        public DataGridView dtgGED;
        private readonly int _filial;
        private readonly int _caixa;
        private readonly int _mes;

        public ControleGED(int filial, int caixa, int mes)
        {
            _filial = filial;
            _caixa = caixa;
            _mes = mes;
            Text = "Controle GED";
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(820, 420);
            dtgGED = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false };
            Controls.Add(dtgGED);
            Load += ControleGED_Load;
        }

        private void ControleGED_Load(object sender, EventArgs e)
        {
            DateTime data = _mes > 0 ? new DateTime(DateTime.Today.Year, _mes, 1) : DateTime.Today;
            string tabela = "wslinear" + data.ToString("MMyy") + "_arqs";
            if (!DBHelper.TabelaExistente(tabela)) return;

            string sql = "select data, loja, caixa, num_nfce, serie, chavenfe, status_arq, idGED from " + tabela +
                         " where idGED <= 0 and status_arq in (1,2,4)";
            if (_filial > 0) sql += " and loja = @loja";
            if (_caixa > 0) sql += " and caixa = @caixa";

            var dt = new DataTable();
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand(sql + " order by data, loja, caixa, num_nfce", conn))
            {
                cmd.Parameters.AddWithValue("@loja", _filial);
                cmd.Parameters.AddWithValue("@caixa", _caixa);
                new MySqlDataAdapter(cmd).Fill(dt);
            }
            dtgGED.DataSource = dt;
        }
    }
}
