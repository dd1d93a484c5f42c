using System.Drawing;
using System.Windows.Forms;

namespace LinearServiceManager
{
    /// <summary>
    /// Caixa de diálogo que pede um texto ao usuário (código de processamento ou senha).
    /// </summary>
    public class InputBox : Form
    {
        private readonly Label lblMensagem = new Label();
        private readonly TextBox txtValor = new TextBox();
        private readonly Button btnOk = new Button();
        private readonly Button btnCancelar = new Button();

        /// <param name="mensagem">Texto exibido acima do campo.</param>
        /// <param name="titulo">Título da janela.</param>
        /// <param name="senha">Quando verdadeiro, o campo esconde o que é digitado.</param>
        public InputBox(string mensagem, string titulo, bool senha)
        {
            Text = titulo;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            MinimizeBox = false;
            MaximizeBox = false;
            ClientSize = new Size(360, 110);

            lblMensagem.Text = mensagem;
            lblMensagem.SetBounds(12, 12, 336, 20);
            txtValor.SetBounds(12, 38, 336, 20);
            txtValor.UseSystemPasswordChar = senha;
            btnOk.Text = "OK";
            btnOk.DialogResult = DialogResult.OK;
            btnOk.SetBounds(192, 72, 75, 25);
            btnCancelar.Text = "Cancelar";
            btnCancelar.DialogResult = DialogResult.Cancel;
            btnCancelar.SetBounds(273, 72, 75, 25);

            Controls.AddRange(new Control[] { lblMensagem, txtValor, btnOk, btnCancelar });
            AcceptButton = btnOk;
            CancelButton = btnCancelar;
        }

        /// <summary>
        /// Exibe a caixa e devolve o texto informado, ou "" quando o usuário cancela.
        /// </summary>
        public string ShowBox()
        {
            return ShowDialog() == DialogResult.OK ? txtValor.Text : "";
        }
    }
}
