// Stand-in for Microsoft.Owin.Hosting and Microsoft.Owin.Host.HttpListener (Katana): starts an
// OWIN application from its startup class and serves it over System.Net.HttpListener.
// Written from the callers in DorveTo (Publicador: StartOptions, WebApp.Start<Startup>).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Owin.Builder;
using Owin;

namespace Microsoft.Owin.Hosting
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    public class StartOptions
    {
        public StartOptions()
        {
            Urls = new List<string>();
        }

        public StartOptions(string url) : this()
        {
            Urls.Add(url);
        }

        public IList<string> Urls { get; private set; }
    }

    public static class WebApp
    {
        /// <summary>
        /// Builds the pipeline through TStartup.Configuration(IAppBuilder) and listens on the
        /// given urls until the returned object is disposed.
        /// </summary>
        public static IDisposable Start<TStartup>(StartOptions options)
        {
            var builder = new AppBuilder();
            var startup = Activator.CreateInstance(typeof(TStartup));
            var configuration = typeof(TStartup).GetMethod("Configuration", new[] { typeof(IAppBuilder) })
                ?? throw new MissingMethodException(typeof(TStartup).FullName, "Configuration");
            try
            {
                configuration.Invoke(startup, new object[] { builder });
            }
            catch (TargetInvocationException ex) when (ex.InnerException != null)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw();
            }
            var app = (AppFunc)builder.Build(typeof(AppFunc));
            return new ServidorHttpListener(app, options.Urls);
        }

        public static IDisposable Start<TStartup>(string url)
        {
            return Start<TStartup>(new StartOptions(url));
        }
    }

    internal sealed class ServidorHttpListener : IDisposable
    {
        private readonly AppFunc _app;
        private readonly HttpListener _listener = new HttpListener();
        private readonly CancellationTokenSource _encerrar = new CancellationTokenSource();

        public ServidorHttpListener(AppFunc app, IEnumerable<string> urls)
        {
            _app = app;
            foreach (var url in urls)
                _listener.Prefixes.Add(url.EndsWith("/") ? url : url + "/");
            _listener.Start();
            Task.Run(Aceitar);
        }

        private async Task Aceitar()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext contexto;
                try
                {
                    contexto = await _listener.GetContextAsync().ConfigureAwait(false);
                }
                catch (Exception) when (!_listener.IsListening || _encerrar.IsCancellationRequested)
                {
                    return;
                }
                catch (HttpListenerException)
                {
                    continue;
                }
                var _ = Task.Run(() => Atender(contexto));
            }
        }

        private async Task Atender(HttpListenerContext contexto)
        {
            var requisicao = contexto.Request;
            var resposta = contexto.Response;
            var corpoResposta = new MemoryStream();
            var env = CriarAmbiente(requisicao, corpoResposta);
            try
            {
                await _app(env).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                // Like Katana: an exception that reaches the server ends the request with 500.
                env["owin.ResponseStatusCode"] = 500;
                corpoResposta = new MemoryStream();
                Console.Error.WriteLine(ex);
            }
            try
            {
                resposta.StatusCode = env.TryGetValue("owin.ResponseStatusCode", out object status) && status is int s ? s : 200;
                if (env.TryGetValue("owin.ResponseReasonPhrase", out object frase) && frase is string f && f.Length > 0)
                    resposta.StatusDescription = f;
                var cabecalhos = (IDictionary<string, string[]>)env["owin.ResponseHeaders"];
                foreach (var cabecalho in cabecalhos)
                {
                    if (string.Equals(cabecalho.Key, "Content-Length", StringComparison.OrdinalIgnoreCase))
                        continue;
                    if (string.Equals(cabecalho.Key, "Content-Type", StringComparison.OrdinalIgnoreCase))
                        resposta.ContentType = string.Join(",", cabecalho.Value);
                    else if (string.Equals(cabecalho.Key, "Transfer-Encoding", StringComparison.OrdinalIgnoreCase))
                        continue;
                    else
                        foreach (var valor in cabecalho.Value)
                            resposta.AppendHeader(cabecalho.Key, valor);
                }
                // The whole response is buffered, so it always goes with its Content-Length.
                resposta.ContentLength64 = corpoResposta.Length;
                corpoResposta.Position = 0;
                await corpoResposta.CopyToAsync(resposta.OutputStream).ConfigureAwait(false);
                resposta.OutputStream.Close();
            }
            catch (Exception)
            {
                try { resposta.Abort(); } catch { }
            }
        }

        private IDictionary<string, object> CriarAmbiente(HttpListenerRequest requisicao, Stream corpoResposta)
        {
            var cabecalhos = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
            foreach (string nome in requisicao.Headers.AllKeys)
                cabecalhos[nome] = requisicao.Headers.GetValues(nome);

            var query = requisicao.Url.Query;
            return new Dictionary<string, object>(StringComparer.Ordinal)
            {
                ["owin.Version"] = "1.0",
                ["owin.CallCancelled"] = _encerrar.Token,
                ["owin.RequestProtocol"] = "HTTP/" + requisicao.ProtocolVersion,
                ["owin.RequestMethod"] = requisicao.HttpMethod,
                ["owin.RequestScheme"] = requisicao.Url.Scheme,
                ["owin.RequestPathBase"] = string.Empty,
                ["owin.RequestPath"] = requisicao.Url.AbsolutePath,
                ["owin.RequestQueryString"] = query.StartsWith("?") ? query.Substring(1) : query,
                ["owin.RequestHeaders"] = cabecalhos,
                ["owin.RequestBody"] = requisicao.InputStream,
                ["owin.ResponseHeaders"] = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase),
                ["owin.ResponseBody"] = corpoResposta,
                ["server.RemoteIpAddress"] = requisicao.RemoteEndPoint?.Address.ToString(),
                ["server.RemotePort"] = requisicao.RemoteEndPoint?.Port.ToString(),
                ["server.LocalIpAddress"] = requisicao.LocalEndPoint?.Address.ToString(),
                ["server.LocalPort"] = requisicao.LocalEndPoint?.Port.ToString(),
                ["server.IsLocal"] = requisicao.IsLocal,
            };
        }

        public void Dispose()
        {
            _encerrar.Cancel();
            try { _listener.Stop(); } catch { }
            try { _listener.Close(); } catch { }
        }
    }
}
