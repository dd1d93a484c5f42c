using System.Drawing;
using System.Windows.Forms;

namespace CydeRo
{
    /// <summary>
    /// Mensagem em forma de grade (clsGeralPainel.MsgBoxGrid).
    /// </summary>
    public class FrmMsgGrid : Form
    {
        public DataGridView dtgmsg;

        public FrmMsgGrid()
        {
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new Size(760, 360);
            dtgmsg = new DataGridView
            {
                Name = "dtgmsg",
                Dock = DockStyle.Fill,
                AllowUserToAddRows = false,
                ReadOnly = true
            };
            Controls.Add(dtgmsg);
        }
    }
}
