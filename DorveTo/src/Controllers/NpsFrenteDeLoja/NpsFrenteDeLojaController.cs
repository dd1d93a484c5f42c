/*
 * Exposes POST api/NpsFrenteDeLoja/Concluir, which passes a list of NPS records from the request
 * body to the injected service and returns its boolean result. The call runs inside
 * PrepararResult, so an invalid model state returns 422 before the service runs, and business
 * errors become 400 or 422, as the Swagger attributes declare.
 */
using ZenriVan.Interfaces.NpsFrenteDeLoja;
using ZenriVan.Models.NpsFrenteDeLoja;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using Swashbuckle.Swagger.Annotations;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.NpsFrenteDeLoja
{
    [RoutePrefix("api/NpsFrenteDeLoja")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse(422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class NpsFrenteDeLojaController : LogServidorController
    {
        private readonly INpsFrenteDeLojaService _NpsFrenteDeLojaService;
        /// <summary>
        /// The service arrives through the constructor, so the configured dependency resolver
        /// supplies its instance.
        /// </summary>
        public NpsFrenteDeLojaController(INpsFrenteDeLojaService npsFrenteDeLojaService)
        {
            _NpsFrenteDeLojaService = npsFrenteDeLojaService;
        }

        [HttpPost]
        [SwaggerResponse(HttpStatusCode.OK, "Concluir Transacao", typeof(bool))]
        [Route("Concluir")]
        public HttpResponseMessage Concluir([FromBody] List<ZenriVan.Models.NpsFrenteDeLoja.NpsFrenteDeLoja> listaNps)
        {
            return PrepararResult(() => { 
                return _NpsFrenteDeLojaService.ConcluirTransacao(listaNps);
            });
        }

    }
}
