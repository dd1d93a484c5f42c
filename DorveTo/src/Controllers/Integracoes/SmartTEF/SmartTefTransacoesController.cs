/*
 * Exposes two POST endpoints under api/SmartTef/Transacoes that conclude or cancel a SmartTEF
 * transaction by handing the posted TransacaoSmartTEF to an injected ISmartTefService. Each call
 * runs inside PrepararResult, and the class attributes document a 400 BusinessExceptionResponse
 * for business errors and a 422 CamposInvalidosExceptionResponse for invalid fields.
 */
using ZenriVan.Exceptions;
using ZenriVan.Interfaces.SmartTEF;
using ZenriVan.Models.SmartTEF;
using Swashbuckle.Swagger.Annotations;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.Integracoes.SmartTEF
{
    [RoutePrefix("api/SmartTef/Transacoes")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse((HttpStatusCode)422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class SmartTefTransacoesController : LogServidorController
    {

        /// <summary>
        /// Set once from the constructor argument; both actions use this same instance.
        /// </summary>
        private readonly ISmartTefService _smartTefService;

        public SmartTefTransacoesController(ISmartTefService smartTefService)
        {
            _smartTefService = smartTefService;
        }

        [HttpPost]

        [SwaggerResponse(HttpStatusCode.OK, "Concluir Transacao", typeof(bool))]
        [Route("Concluir")]
        public HttpResponseMessage Concluir([FromBody] TransacaoSmartTEF cupom)
        {
            // The service call is passed as a delegate so that PrepararResult turns its outcome
            // into the response.
            return this.PrepararResult(() =>
            {
                return _smartTefService.ConcluirTranscao(cupom);
            });
        }

        [HttpPost]

        [SwaggerResponse(HttpStatusCode.OK, "Cancelar Transacao", typeof(bool))]
        [Route("Cancelar")]
        public HttpResponseMessage Cancelar([FromBody] TransacaoSmartTEF cupom)
        {
            return this.PrepararResult(() =>
            {
                return _smartTefService.CancelarTranscao(cupom);
            });
        }

    }
}
