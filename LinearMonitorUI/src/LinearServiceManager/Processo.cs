using System.Drawing;
using System.Windows.Forms;
using MideZo.Core.Model;

namespace LinearServiceManager
{
    /// <summary>
    /// Quadro de um processamento no painel de processos: código, descrição, situação (em
    /// execução, com erro) e datas da última e da próxima execução.
    /// </summary>
    public class Processo : UserControl
    {
        public Processamento processamento;

        private readonly Label lblDescricao = new Label();
        private readonly Label lblSituacao = new Label();
        private readonly Label lblExecucao = new Label();

        public Processo(Processamento p)
        {
            Size = new Size(260, 64);
            BorderStyle = BorderStyle.FixedSingle;
            lblDescricao.SetBounds(4, 4, 250, 16);
            lblDescricao.Font = new Font(Font, FontStyle.Bold);
            lblSituacao.SetBounds(4, 22, 250, 16);
            lblExecucao.SetBounds(4, 40, 250, 16);
            Controls.AddRange(new Control[] { lblDescricao, lblSituacao, lblExecucao });
            CarregarProcessamento(p);
        }

        public void CarregarProcessamento(Processamento p)
        {
            processamento = p;
            lblDescricao.Text = string.Format("{0} - {1}", p.IdProcessamento, p.Descricao);
            lblSituacao.Text = p.EmExecucao ? "Em execução" : p.PossuiErro ? "Erro: " + p.MensagemErro : p.Habilitado ? "Aguardando" : "Desabilitado";
            lblSituacao.ForeColor = p.PossuiErro ? Color.Red : p.EmExecucao ? Color.Green : ForeColor;
            lblExecucao.Text = string.Format("Última: {0:dd/MM/yyyy HH:mm:ss}  Próxima: {1:dd/MM/yyyy HH:mm:ss}", p.DataUltimaExecucao, p.DataProximaExecucao);
        }
    }
}
