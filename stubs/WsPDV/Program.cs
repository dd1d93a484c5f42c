// Host of the WSPDV stand-in (see wsPDV.asmx): Mono's ASP.NET runtime serves wsPDV.asmx from this
// folder behind an HttpListener (Debian's xsp4 does not start under Mono 6: it needs TLS classes
// that Mono.Security no longer has). Usage: WsPDV.exe http://127.0.0.1:PORT/ [folder]; the
// received data go to folder (default: wspdv/ in the temp folder). Runs until the end of its input.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace WsPDV
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string prefixo = args.Length > 0 ? args[0] : "http://127.0.0.1:8091/";
            string raiz = Path.GetDirectoryName(Path.GetDirectoryName(typeof(Program).Assembly.Location));
            Environment.SetEnvironmentVariable("WSPDV_PASTA", Path.GetFullPath(args.Length > 1 ? args[1] : Path.Combine(Path.GetTempPath(), "wspdv")));
            var porta = (Porta)ApplicationHost.CreateApplicationHost(typeof(Porta), "/", raiz);
            var listener = new HttpListener();
            listener.Prefixes.Add(prefixo);
            listener.Start();
            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch { return; }
                    ThreadPool.QueueUserWorkItem(_ => Atender(porta, ctx));
                }
            }) { IsBackground = true }.Start();
            Console.WriteLine("WSPDV (stand-in) em " + prefixo + "wsPDV.asmx, dados em " + Environment.GetEnvironmentVariable("WSPDV_PASTA"));
            while (Console.In.ReadLine() != null) { }
            listener.Stop();
        }

        private static void Atender(Porta porta, HttpListenerContext ctx)
        {
            try
            {
                var corpo = new MemoryStream();
                ctx.Request.InputStream.CopyTo(corpo);
                var cabecalhos = new List<string>();
                foreach (string nome in ctx.Request.Headers) { cabecalhos.Add(nome); cabecalhos.Add(ctx.Request.Headers[nome]); }
                byte[] resposta = porta.Processar(ctx.Request.HttpMethod, ctx.Request.Url.AbsolutePath, ctx.Request.Url.Query.TrimStart('?'),
                                                  cabecalhos.ToArray(), corpo.ToArray(), out int status, out string[] cabecalhosResposta);
                ctx.Response.StatusCode = status;
                for (int i = 0; i + 1 < cabecalhosResposta.Length; i += 2)
                    if (!string.Equals(cabecalhosResposta[i], "Content-Length", StringComparison.OrdinalIgnoreCase))
                        ctx.Response.Headers[cabecalhosResposta[i]] = cabecalhosResposta[i + 1];
                ctx.Response.ContentLength64 = resposta.Length;
                ctx.Response.OutputStream.Write(resposta, 0, resposta.Length);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                ctx.Response.StatusCode = 500;
            }
            ctx.Response.Close();
        }
    }

    /// <summary>Lives in the ASP.NET application's domain and runs each request there.</summary>
    public class Porta : MarshalByRefObject
    {
        public override object InitializeLifetimeService() => null;

        public byte[] Processar(string verbo, string caminho, string consulta, string[] cabecalhos, byte[] corpo, out int status, out string[] cabecalhosResposta)
        {
            var pedido = new Pedido(verbo, caminho.TrimStart('/'), consulta, cabecalhos, corpo);
            HttpRuntime.ProcessRequest(pedido);
            pedido.Fim.WaitOne();
            status = pedido.Status;
            cabecalhosResposta = pedido.Cabecalhos.ToArray();
            return pedido.Saida.ToArray();
        }
    }

    /// <summary>One request as ASP.NET reads it, with its body and headers; the answer is kept.</summary>
    internal class Pedido : SimpleWorkerRequest
    {
        private readonly string _verbo;
        private readonly string[] _cabecalhos;
        private readonly byte[] _corpo;
        public readonly ManualResetEvent Fim = new ManualResetEvent(false);
        public readonly MemoryStream Saida = new MemoryStream();
        public readonly List<string> Cabecalhos = new List<string>();
        public int Status = 200;

        public Pedido(string verbo, string pagina, string consulta, string[] cabecalhos, byte[] corpo) : base(pagina, consulta, TextWriter.Null)
        {
            _verbo = verbo;
            _cabecalhos = cabecalhos;
            _corpo = corpo;
        }

        public override string GetHttpVerbName() => _verbo;

        public override string GetUnknownRequestHeader(string nome)
        {
            for (int i = 0; i + 1 < _cabecalhos.Length; i += 2)
                if (string.Equals(_cabecalhos[i], nome, StringComparison.OrdinalIgnoreCase)) return _cabecalhos[i + 1];
            return null;
        }

        public override string GetKnownRequestHeader(int indice) => GetUnknownRequestHeader(GetKnownRequestHeaderName(indice));

        public override string[][] GetUnknownRequestHeaders()
        {
            var todos = new List<string[]>();
            for (int i = 0; i + 1 < _cabecalhos.Length; i += 2) todos.Add(new[] { _cabecalhos[i], _cabecalhos[i + 1] });
            return todos.ToArray();
        }

        public override byte[] GetPreloadedEntityBody() => _corpo;
        public override int GetPreloadedEntityBodyLength() => _corpo.Length;
        public override int GetTotalEntityBodyLength() => _corpo.Length;
        public override bool IsEntireEntityBodyIsPreloaded() => true;
        public override int ReadEntityBody(byte[] buffer, int size) => 0;

        public override void SendStatus(int codigo, string descricao) => Status = codigo;
        public override void SendKnownResponseHeader(int indice, string valor) { Cabecalhos.Add(GetKnownResponseHeaderName(indice)); Cabecalhos.Add(valor); }
        public override void SendUnknownResponseHeader(string nome, string valor) { Cabecalhos.Add(nome); Cabecalhos.Add(valor); }
        public override void SendResponseFromMemory(byte[] dados, int tamanho) => Saida.Write(dados, 0, tamanho);
        public override void FlushResponse(bool final) { }
        public override void EndOfRequest() => Fim.Set();
    }
}
