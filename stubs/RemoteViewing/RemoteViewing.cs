// Stand-in for the RemoteViewing VNC library (not served here): only the members the panel's
// FrmVnc calls. The client opens a plain TCP connection to the till's VNC port and reads the
// server's RFB greeting; it draws no remote screen.
using System;
using System.Net.Sockets;
using System.Text;
using System.Windows.Forms;

namespace RemoteViewing.Vnc
{
    public enum VncFailureReason { Unknown, UnsupportedProtocolVersion }

    public class VncException : Exception
    {
        public VncException(string message, VncFailureReason reason) : base(message) { Reason = reason; }
        public VncFailureReason Reason { get; private set; }
    }

    public class VncClientConnectOptions
    {
        public bool ShareDesktop { get; set; }
        public char[] Password { get; set; }
    }

    public class VncClient
    {
        private TcpClient _tcp;
        public double MaxUpdateRate { get; set; }
        public object UserData { get; set; }
        public bool IsConnected { get { return _tcp != null && _tcp.Connected; } }
        public string ServerVersion { get; private set; }

        public void Connect(string hostname, int port, VncClientConnectOptions options)
        {
            var tcp = new TcpClient();
            tcp.Connect(hostname, port);
            var stream = tcp.GetStream();
            stream.ReadTimeout = 5000;
            var buffer = new byte[12];
            int lidos = 0;
            while (lidos < buffer.Length)
            {
                int n = stream.Read(buffer, lidos, buffer.Length - lidos);
                if (n <= 0) break;
                lidos += n;
            }
            ServerVersion = Encoding.ASCII.GetString(buffer, 0, lidos);
            if (!ServerVersion.StartsWith("RFB "))
            {
                tcp.Close();
                throw new VncException("Not a VNC server.", VncFailureReason.UnsupportedProtocolVersion);
            }
            _tcp = tcp;
        }

        public void Close()
        {
            if (_tcp != null) _tcp.Close();
            _tcp = null;
        }
    }
}

namespace RemoteViewing.Windows.Forms
{
    public class VncControl : Control
    {
        public VncControl() { Client = new RemoteViewing.Vnc.VncClient(); }
        public RemoteViewing.Vnc.VncClient Client { get; set; }
        public bool AllowClipboardSharingFromServer { get; set; }
        public bool AllowClipboardSharingToServer { get; set; }
        public bool AllowInput { get; set; }
        public bool AllowRemoteCursor { get; set; }
        public bool AutoScroll { get; set; }
        public AutoSizeMode AutoSizeMode { get; set; }
        public BorderStyle BorderStyle { get; set; }
        public void ScrollControlIntoView(Control c) { }
    }
}
