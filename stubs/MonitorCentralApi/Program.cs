// Stand-in for the maker's central monitor API (server authorization, licence renewal, tasks,
// monitoring posts, versions), a licence server that is not in the repo. It always refuses: every
// request gets 403 with a JSON message. Usage: MonitorCentralApi.exe http://127.0.0.1:PORT/
using System;
using System.Net;
using System.Text;

namespace MonitorCentralApi
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var listener = Iniciar(args.Length > 0 ? args[0] : "http://127.0.0.1:8089/");
            Console.WriteLine("Central API (stand-in) recusando em " + string.Join(" ", listener.Prefixes));
            while (Console.In.ReadLine() != null) { }
            listener.Stop();
        }

        public static HttpListener Iniciar(string prefixo)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add(prefixo);
            listener.Start();
            listener.BeginGetContext(Responder, listener);
            return listener;
        }

        private static void Responder(IAsyncResult resultado)
        {
            var listener = (HttpListener)resultado.AsyncState;
            HttpListenerContext contexto;
            try { contexto = listener.EndGetContext(resultado); }
            catch (Exception) { return; }
            listener.BeginGetContext(Responder, listener);

            byte[] corpo = Encoding.UTF8.GetBytes("{\"error\":\"não autorizado\"}");
            contexto.Response.StatusCode = 403;
            contexto.Response.ContentType = "application/json";
            contexto.Response.OutputStream.Write(corpo, 0, corpo.Length);
            contexto.Response.Close();
        }
    }
}
