using System.Drawing;
using System.Windows.Forms;

namespace LinearServiceManager
{
    /// <summary>
    /// Janela de espera exibida enquanto o serviço é parado, iniciado ou instalado.
    /// </summary>
    public class Aguarde : Form
    {
        public Aguarde()
        {
            Text = "Linear Monitor";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ControlBox = false;
            ClientSize = new Size(260, 70);
            Controls.Add(new Label { Text = "Aguarde, processando...", AutoSize = true, Location = new Point(60, 27) });
        }
    }
}
