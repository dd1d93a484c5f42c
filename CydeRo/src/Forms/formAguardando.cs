using System.Drawing;
using System.Windows.Forms;

namespace CydeRo.Forms
{
    /// <summary>
    /// Janela "aguardando" dos métodos externos (linha de comando): mensagem e, quando há total,
    /// barra de progresso. Add(total, msg) inicia a contagem; Add(-1, "") avança um passo.
    /// </summary>
    public class formAguardando : Form
    {
        private readonly Label lblMensagem;
        private readonly ProgressBar pgrAguardando;

        public formAguardando()
        {
            Text = "Aguarde";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(360, 76);
            lblMensagem = new Label { Location = new Point(12, 10), Size = new Size(336, 24) };
            pgrAguardando = new ProgressBar { Location = new Point(12, 40), Size = new Size(336, 20), Visible = false };
            Controls.Add(lblMensagem);
            Controls.Add(pgrAguardando);
        }

        public void ExibirForm(string mensagem)
        {
            lblMensagem.Text = mensagem;
            Show();
            Refresh();
        }

        public void Add(int quantidade, string mensagem)
        {
            if (quantidade >= 0)
            {
                pgrAguardando.Maximum = quantidade;
                pgrAguardando.Value = 0;
                pgrAguardando.Visible = quantidade > 0;
                ExibirForm(mensagem);
                return;
            }
            if (pgrAguardando.Value < pgrAguardando.Maximum)
                pgrAguardando.Value++;
            if (mensagem != "")
                lblMensagem.Text = mensagem;
            Refresh();
        }
    }
}
