using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Linear.Tests.ZenriVanIntegracoes
{
    /// <summary>
    /// Servidor HTTP de teste em 127.0.0.1 (porta livre): guarda cada requisição e responde com o JSON dado
    /// (ou com o JSON que a função dá para o caminho pedido).
    /// </summary>
    internal sealed class ServidorLocal : IDisposable
    {
        public class Requisicao
        {
            public string Metodo;
            public string Caminho;
            public WebHeaderCollection Cabecalhos = new WebHeaderCollection();
            public string Corpo;
            public string Autorizacao => Cabecalhos["Authorization"];
        }

        private readonly HttpListener _listener = new HttpListener();
        private readonly Func<string, string> _resposta;
        private readonly int _status;
        public readonly List<Requisicao> Recebidas = new List<Requisicao>();
        public string BaseUrl { get; }

        public ServidorLocal(string respostaJson, int status = 200) : this(caminho => respostaJson, status) { }

        public ServidorLocal(Func<string, string> respostaPorCaminho, int status = 200)
        {
            _resposta = respostaPorCaminho;
            _status = status;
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
                var req = new Requisicao { Metodo = ctx.Request.HttpMethod, Caminho = ctx.Request.Url.PathAndQuery };
                foreach (string nome in ctx.Request.Headers) req.Cabecalhos[nome] = ctx.Request.Headers[nome];
                using (var leitor = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) req.Corpo = leitor.ReadToEnd();
                lock (Recebidas) Recebidas.Add(req);
                var bytes = Encoding.UTF8.GetBytes(_resposta(ctx.Request.Url.AbsolutePath) ?? "{}");
                ctx.Response.StatusCode = _status;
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
