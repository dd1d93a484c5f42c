using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace DorveTo.Model.AtualizacaoAutomatica
{
    /// <summary>
    /// Answers the request with the stream as a file download under the given name.
    /// </summary>
    public class arquivoResult : IHttpActionResult
    {
        private readonly Stream _arquivo;
        private readonly HttpRequestMessage _request;
        private readonly string _nomeArquivo;

        public arquivoResult(Stream arquivo, HttpRequestMessage request, string nomeArquivo)
        {
            _arquivo = arquivo;
            _request = request;
            _nomeArquivo = nomeArquivo;
        }

        public Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
        {
            var resposta = _request.CreateResponse(HttpStatusCode.OK);
            resposta.Content = new StreamContent(_arquivo);
            resposta.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            resposta.Content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment") { FileName = _nomeArquivo };
            return Task.FromResult(resposta);
        }
    }
}
