using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using DorveTo.Middleware;
using Xunit;

namespace Linear.Tests.DorveToApi
{
    public class MiddlewareTests
    {
        private static Dictionary<string, object> Ambiente(string contentLength, Stream corpoResposta)
        {
            var cabecalhos = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
            if (contentLength != null)
                cabecalhos["Content-Length"] = new[] { contentLength };
            return new Dictionary<string, object>
            {
                ["owin.RequestMethod"] = "POST",
                ["owin.RequestPath"] = "/api/WsNFCe",
                ["owin.RequestQueryString"] = "",
                ["owin.RequestHeaders"] = cabecalhos,
                ["owin.RequestBody"] = Stream.Null,
                ["owin.ResponseHeaders"] = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase),
                ["owin.ResponseBody"] = corpoResposta,
            };
        }

        [Theory]
        [InlineData("10485761", true)]   // 10 MiB + 1: refused
        [InlineData("10485760", false)]  // exactly 10 MiB: accepted
        [InlineData("abc", false)]       // no usable length: passed on
        public async Task LimiteDeTamanho_RecusaComStatus413SoAcimaDe10MiB(string contentLength, bool recusa)
        {
            bool seguiu = false;
            var corpo = new MemoryStream();
            var env = Ambiente(contentLength, corpo);
            var middleware = new RequestSizeLimitMiddleware(e => { seguiu = true; return Task.FromResult(0); });

            await middleware.Invoke(env);

            Assert.Equal(!recusa, seguiu);
            if (recusa)
            {
                Assert.Equal(413, env["owin.ResponseStatusCode"]);
                Assert.Contains("Payload Too Large", Encoding.UTF8.GetString(corpo.ToArray()));
            }
        }
    }
}
