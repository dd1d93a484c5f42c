using System;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Model;

namespace CydeRo
{
    /// <summary>
    /// Aviso "aguarde" que clsGeralPainel.MensagemAguarde põe sobre a tela enquanto um processo
    /// roda. Fecha-se quando clsGeralPainel.FecharAguarde fica true e devolve o uso da tela.
    /// </summary>
    public class FrmAguarde : Form
    {
        public ProgressBar PgrWait;
        public Label lblQtd;
        public Label lblMensagem;
        public int MaxFiles;
        public Form FrmPainel;
        private readonly Timer tmrFechar;

        public FrmAguarde(string mensagem)
        {
            Name = "FrmAguarde";
            Text = "Aguarde";
            FormBorderStyle = FormBorderStyle.FixedSingle;
            ControlBox = false;
            ShowInTaskbar = false;
            ClientSize = new Size(360, 96);

            lblMensagem = new Label { Text = mensagem, Location = new Point(12, 10), Size = new Size(336, 30) };
            PgrWait = new ProgressBar { Location = new Point(12, 44), Size = new Size(336, 20) };
            lblQtd = new Label { Location = new Point(12, 70), Size = new Size(336, 18), TextAlign = ContentAlignment.MiddleCenter };
            Controls.Add(lblMensagem);
            Controls.Add(PgrWait);
            Controls.Add(lblQtd);

            tmrFechar = new Timer { Interval = 300 };
            tmrFechar.Tick += TmrFechar_Tick;
            tmrFechar.Start();
        }

        public void AtualizarContador()
        {
            lblQtd.Text = PgrWait.Value + "/" + MaxFiles;
            lblQtd.Refresh();
        }

        private void TmrFechar_Tick(object sender, EventArgs e)
        {
            if (!clsGeralPainel.FecharAguarde) return;

            tmrFechar.Stop();
            if (FrmPainel != null)
            {
                foreach (Control item in FrmPainel.Controls)
                    item.Enabled = true;
                FrmPainel.Controls.Remove(this);
            }
            Close();
        }
    }
}
