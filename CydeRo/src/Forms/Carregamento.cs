using System.Drawing;
using System.Windows.Forms;

namespace CydeRo
{
    /// <summary>
    /// Janela de espera com barra de progresso, usada pelas exportações e pela Análise Fiscal.
    /// </summary>
    public class Carregamento : Form
    {
        public ProgressBar PgrWait;
        public Label lblQtd;
        public Label lblMensagem;

        public Carregamento()
        {
            Text = "Carregando";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(360, 96);

            lblMensagem = new Label { Text = "Aguarde...", Location = new Point(12, 10), Size = new Size(336, 30) };
            PgrWait = new ProgressBar { Location = new Point(12, 44), Size = new Size(336, 20) };
            lblQtd = new Label { Location = new Point(12, 70), Size = new Size(336, 18), TextAlign = ContentAlignment.MiddleCenter };
            Controls.Add(lblMensagem);
            Controls.Add(PgrWait);
            Controls.Add(lblQtd);
        }
    }
}
