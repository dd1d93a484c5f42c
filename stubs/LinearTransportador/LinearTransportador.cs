// Stand-in for LinearTransportador (the maker's file transporter between server and PDVs, started
// as LinearTransportadorStarter.exe), which is not in the repo. A plain stand-in that lets the
// callers run (DorveTo's LinearTransportadorService and Startup, CydeRo's panel): it keeps
// what it was started with and runs no transport, and for the panel's remote-screen starter only
// records the host asked for (no remote screen is shown).
using System;
using SimpleInjector;
using LinearTransportador.Interfaces;

namespace LinearTransportador.Interfaces
{
    public interface IServerProvider
    {
        void IniciarTarefasServer();
    }
}

namespace LinearTransportador
{
    public enum WindowState { Normal, Minimized, Maximized }

    public class Iniciador : IDisposable
    {
        public string Host { get; private set; }
        public void IniciarRemoteServer(string host, WindowState estado) { Host = host; }
        public void Dispose() { Host = null; }

        public string Identificador { get; private set; }
        public string Porta { get; private set; }
        public string Caminho { get; private set; }
        public bool Iniciado { get; private set; }

        public void IniciarServerProcess(string identificador, string porta, string caminho, bool exibirJanela)
        {
            Identificador = identificador;
            Porta = porta;
            Caminho = caminho;
            Iniciado = true;
        }
    }

    public class ServerProvider : IServerProvider
    {
        public bool TarefasIniciadas { get; private set; }

        public void IniciarTarefasServer()
        {
            TarefasIniciadas = true;
        }
    }

    public static class SetupServices
    {
        public static void Registrar(Container container)
        {
            container.Register<IServerProvider, ServerProvider>(Lifestyle.Singleton);
        }
    }
}
