/*
 * Opens the panel form as a modal dialog, passing null to its constructor.
 */
namespace CydeRo
{
    public class ClsPainel
    {
        public void ExecutaPainel()
        {
            FrmPainel painel = new FrmPainel(null);
            painel.ShowDialog();
        }
    }
}
