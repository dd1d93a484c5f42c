/*
 * Read-only text viewer. It pretty-prints input that parses as JSON and shows any other text
 * unchanged.
 */
using Newtonsoft.Json.Linq;
using System.Windows.Forms;

namespace CydeRo.Forms
{
    public partial class VisualizarTexto : Form
    {
        public VisualizarTexto(string texto)
        {
            InitializeComponent();

            try
            {
                // If the parse fails, the catch leaves texto as it was.
                var json = JToken.Parse(texto);
                texto = json.ToString(Newtonsoft.Json.Formatting.Indented);
            }
            catch
            {
                //Não faz nada
            }

            txtTexto.Text = texto;
        }
    }
}
