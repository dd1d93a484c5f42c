/*
 * Shows a host's remote desktop in a VNC control. The caller sets IPCaixa, NPortaCaixa and, if
 * needed, PassWordCaixa before the form loads. Load then connects once, and closing the form ends
 * the session. Connection errors appear in message boxes and leave the form open but unconnected.
 */
using System;
using System.Windows.Forms;
using RemoteViewing.Vnc;

namespace CydeRo
{
    public partial class FrmVnc : Form
    {
        public string IPCaixa, PassWordCaixa = "<senha-vnc>";
        /// <summary>
        /// Zero fails the 1 to 65535 check in ConectarVNC, so if the port is never set, an error
        /// dialog appears on load.
        /// </summary>
        public int NPortaCaixa = 0;

        public FrmVnc()
        {
            InitializeComponent();
        }

        private void ConectarVNC()
        {
            // Acts as a toggle: if already connected, the call disconnects instead of
            // reconnecting.
            if (VncView.Client.IsConnected)
            {
                VncView.Client.Close();
                return;
            }

            string hostname = IPCaixa;
            int port;

            if (hostname == "")
            {
                MessageBox.Show(this, "Hostname isn't set.", "Hostname", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            // The int always parses back, so only the range matters: 0 or 70000 shows the error,
            // while 5900 passes.
            if (!(int.TryParse(NPortaCaixa.ToString(), out port) && (port >= 1) && (port <= 65535)))
            {
                MessageBox.Show(this, "Port must be between 1 and 65535.", "Port", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }

            VncClientConnectOptions cnx_options = new VncClientConnectOptions();
            cnx_options.ShareDesktop = true;
            // An empty password leaves Password null, so none is sent and the clearing below is
            // skipped.
            if (PassWordCaixa != "")
            {
                cnx_options.Password = PassWordCaixa.ToCharArray();
            }

            try
            {
                Cursor = Cursors.WaitCursor;
                // The inner finally restores the cursor before either catch shows its dialog.
                try
                {
                    VncView.Client.Connect(hostname, port, cnx_options);
                }
                finally
                {
                    Cursor = Cursors.Default;
                }
            }
            catch (VncException vex)
            {
                MessageBox.Show(this, "Connection failed (" + vex.Reason.ToString() + ").", "Connect", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            catch (System.Net.Sockets.SocketException sex)
            {
                MessageBox.Show(this, "Connection failed (" + sex.SocketErrorCode.ToString() + ").", "Connect", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            finally
            {
                // Zeroes the char array copied from PassWordCaixa on both success and failure; the
                // string field itself is unchanged.
                if (cnx_options.Password != null)
                {
                    //clear pass wd 
                    Array.Clear(cnx_options.Password, 0, cnx_options.Password.Length);
                }
            }

            VncView.ScrollControlIntoView(VncView);
            VncView.AllowRemoteCursor = true;
            VncView.Focus();
        }

        private void FrmVnc_Load(object sender, EventArgs e)
        {
            ConectarVNC();
        }

        private void FrmVnc_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (VncView.Client.IsConnected)
                VncView.Client.Close();
        }
    }
}
