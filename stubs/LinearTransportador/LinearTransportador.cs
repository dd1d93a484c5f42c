// Stand-in for the maker's LinearTransportador library (not in the repo): the remote-screen
// starter the panel calls. It only records the host asked for; no remote screen is shown.
using System;

namespace LinearTransportador
{
    public enum WindowState { Normal, Minimized, Maximized }

    public class Iniciador : IDisposable
    {
        public string Host { get; private set; }
        public void IniciarRemoteServer(string host, WindowState estado) { Host = host; }
        public void Dispose() { Host = null; }
    }
}
