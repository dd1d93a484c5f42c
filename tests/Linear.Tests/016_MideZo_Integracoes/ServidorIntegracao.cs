using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// HTTP server for the tests on 127.0.0.1 (free port): keeps each request and answers by path.
    /// </summary>
    internal sealed class ServidorIntegracao : IDisposable
    {
        public class Requisicao { public string Metodo, Caminho, Autorizacao, Corpo; }

        private readonly HttpListener _listener = new HttpListener();
        private readonly Func<string, string> _resposta;
        public readonly List<Requisicao> Recebidas = new List<Requisicao>();
        public string BaseUrl { get; }

        public ServidorIntegracao(Func<string, string> respostaPorCaminho)
        {
            _resposta = respostaPorCaminho;
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            var porta = ((IPEndPoint)tcp.LocalEndpoint).Port;
            tcp.Stop();
            BaseUrl = $"http://127.0.0.1:{porta}/";
            _listener.Prefixes.Add(BaseUrl);
            _listener.Start();
            Task.Run(Atender);
        }

        private async Task Atender()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = await _listener.GetContextAsync(); }
                catch (Exception) { return; }
                var req = new Requisicao { Metodo = ctx.Request.HttpMethod, Caminho = ctx.Request.Url.AbsolutePath, Autorizacao = ctx.Request.Headers["Authorization"] };
                using (var leitor = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) req.Corpo = leitor.ReadToEnd();
                lock (Recebidas) Recebidas.Add(req);
                var bytes = Encoding.UTF8.GetBytes(_resposta(req.Caminho) ?? "{}");
                ctx.Response.StatusCode = 200;
                ctx.Response.ContentType = "application/json";
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (Exception) { }
        }
    }
}
