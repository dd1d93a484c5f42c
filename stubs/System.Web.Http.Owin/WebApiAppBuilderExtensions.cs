// Stand-in for System.Web.Http.Owin (package Microsoft.AspNet.WebApi.Owin): runs ASP.NET Web API
// as an OWIN middleware. Each OWIN request becomes an HttpRequestMessage handed to Web API's own
// HttpServer; a request that no route matches goes on to the next middleware.
// Written from the callers in DorveTo (Startup: app.UseWebApi(config)).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Hosting;
using Microsoft.Owin;

namespace System.Web.Http.Owin
{
    public class HttpMessageHandlerAdapter
    {
        private readonly Func<IDictionary<string, object>, Task> _next;
        private readonly HttpMessageInvoker _invoker;

        public HttpMessageHandlerAdapter(Func<IDictionary<string, object>, Task> next, HttpServer server)
        {
            _next = next;
            _invoker = new HttpMessageInvoker(server, disposeHandler: false);
        }

        public async Task Invoke(IDictionary<string, object> environment)
        {
            var context = new OwinContext(environment);
            var owinRequest = context.Request;
            var owinResponse = context.Response;

            var host = owinRequest.Headers.Get("Host") ?? "localhost";
            var uri = new Uri((owinRequest.Scheme ?? "http") + "://" + host + owinRequest.PathBase + owinRequest.Path + owinRequest.QueryString);
            var request = new HttpRequestMessage(new HttpMethod(owinRequest.Method), uri);

            var body = owinRequest.Body ?? Stream.Null;
            request.Content = new StreamContent(new CorpoSemFechar(body));
            var cabecalhos = environment.TryGetValue("owin.RequestHeaders", out object h) ? h as IDictionary<string, string[]> : null;
            foreach (var cabecalho in cabecalhos ?? new Dictionary<string, string[]>())
            {
                if (!request.Headers.TryAddWithoutValidation(cabecalho.Key, cabecalho.Value))
                    request.Content.Headers.TryAddWithoutValidation(cabecalho.Key, cabecalho.Value);
            }
            request.Properties["MS_OwinEnvironment"] = environment;
            request.Properties["MS_OwinContext"] = context;
            request.Properties[HttpPropertyKeys.IsLocalKey] = new Lazy<bool>(() => environment.TryGetValue("server.IsLocal", out object local) && local is bool b && b);

            var cancel = environment.TryGetValue("owin.CallCancelled", out object c) && c is CancellationToken t ? t : CancellationToken.None;
            using (var response = await _invoker.SendAsync(request, cancel))
            {
                // No route matched: the next middleware (e.g. static files) gets the request.
                if ((int)response.StatusCode == 404 && request.Properties.TryGetValue(HttpPropertyKeys.NoRouteMatched, out object semRota) && semRota is bool nada && nada)
                {
                    request.Dispose();
                    await _next(environment);
                    return;
                }

                owinResponse.StatusCode = (int)response.StatusCode;
                environment["owin.ResponseReasonPhrase"] = response.ReasonPhrase;
                var saida = (IDictionary<string, string[]>)environment["owin.ResponseHeaders"];
                foreach (var cabecalho in response.Headers)
                    saida[cabecalho.Key] = cabecalho.Value.ToArray();
                if (response.Content != null)
                {
                    // Reading the length first makes Web API buffer content of unknown size.
                    var tamanho = response.Content.Headers.ContentLength;
                    foreach (var cabecalho in response.Content.Headers)
                        saida[cabecalho.Key] = cabecalho.Value.ToArray();
                    await response.Content.CopyToAsync(owinResponse.Body);
                }
            }
            request.Dispose();
        }

        /// <summary>Keeps the OWIN request body open when Web API disposes the request content.</summary>
        private class CorpoSemFechar : Stream
        {
            private readonly Stream _origem;
            public CorpoSemFechar(Stream origem) { _origem = origem; }
            public override bool CanRead => _origem.CanRead;
            public override bool CanSeek => _origem.CanSeek;
            public override bool CanWrite => false;
            public override long Length => _origem.Length;
            public override long Position { get => _origem.Position; set => _origem.Position = value; }
            public override void Flush() { }
            public override int Read(byte[] buffer, int offset, int count) => _origem.Read(buffer, offset, count);
            public override Task<int> ReadAsync(byte[] buffer, int offset, int count, CancellationToken cancellationToken) => _origem.ReadAsync(buffer, offset, count, cancellationToken);
            public override long Seek(long offset, SeekOrigin origin) => _origem.Seek(offset, origin);
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        }
    }
}

namespace Owin
{
    public static class WebApiAppBuilderExtensions
    {
        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpConfiguration configuration)
        {
            return builder.Use(typeof(System.Web.Http.Owin.HttpMessageHandlerAdapter), new HttpServer(configuration));
        }

        public static IAppBuilder UseWebApi(this IAppBuilder builder, HttpServer httpServer)
        {
            return builder.Use(typeof(System.Web.Http.Owin.HttpMessageHandlerAdapter), httpServer);
        }
    }
}
