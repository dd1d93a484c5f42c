using System;
using System.Drawing;
using System.Windows.Forms;
using CydeRo.Model;
using Newtonsoft.Json.Linq;

namespace CydeRo
{
    /// <summary>
    /// Visualiza o XML de uma NFC-e, ou o payload (JSON) de uma integração.
    /// </summary>
    public class FrmVisualizarcs : Form
    {
        public TextBox txtConteudo;

        public FrmVisualizarcs(string conteudo, string nome, bool payload = false)
        {
            Text = "Visualizar XML - " + nome;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(800, 560);
            txtConteudo = new TextBox
            {
                Name = "txtConteudo",
                Multiline = true,
                ReadOnly = true,
                ScrollBars = ScrollBars.Both,
                WordWrap = false,
                Dock = DockStyle.Fill,
                Font = new Font(FontFamily.GenericMonospace, 9F)
            };
            Controls.Add(txtConteudo);
            txtConteudo.Text = Formatar(conteudo, payload);
        }

        private static string Formatar(string conteudo, bool payload)
        {
            if (string.IsNullOrEmpty(conteudo)) return "";
            try
            {
                if (payload && !conteudo.TrimStart().StartsWith("<"))
                    return JToken.Parse(conteudo).ToString(Newtonsoft.Json.Formatting.Indented);
                return System.Xml.Linq.XDocument.Parse(conteudo).ToString();
            }
            catch (Exception)
            {
                return conteudo;
            }
        }
    }
}
