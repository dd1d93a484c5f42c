using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using EvneNex.Model;

namespace CydeRo.Forms
{
    /// <summary>
    /// Configuração da filial escolhida na grade de certificados: lista os registros de
    /// wslinear_configuracoes_lojas da filial.
    /// </summary>
    public class frmConfigSGR : Form
    {
        public DataGridView dtgConfiguracao;
        private readonly int _filial;

        public frmConfigSGR(int filial)
        {
            _filial = filial;
            Text = "Configuração SGR - Filial " + filial.ToString("000");
            StartPosition = FormStartPosition.CenterParent;
            ClientSize = new Size(520, 260);
            dtgConfiguracao = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false };
            Controls.Add(dtgConfiguracao);
            Load += frmConfigSGR_Load;
        }

        private void frmConfigSGR_Load(object sender, EventArgs e)
        {
            try
            {
                dtgConfiguracao.DataSource = new ConfiguracaoWSLinearLoja().CarregarConfiguracaoWSLinearLoja()
                    .Where(c => c.loja == _filial)
                    .Select(c => new { c.Id, c.loja, c.RX })
                    .ToList();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
