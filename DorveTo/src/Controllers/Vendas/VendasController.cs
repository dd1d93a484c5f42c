/*
 * Two POST endpoints under api/Vendas pass one discount, or a list of discounts, to the injected
 * IVendasService and answer 200 once the call returns. A CustomHTTPException from the service is
 * turned into its own Response, so the service chooses status and body for those failures. Any
 * other exception is not caught here.
 */
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.DTO.Vendas;
using DorveTo.Interfaces.Vendas;
using Util = EvneNex.Util;

namespace DorveTo.Controllers.Vendas
{
    [RoutePrefix("api/Vendas")]
    public class VendasController : LogServidorController
    {
        private readonly IVendasService _vendasService;
        /// <summary>
        /// No parameterless constructor exists, so the configured dependency resolver must be able
        /// to supply IVendasService, or the controller cannot be created.
        /// </summary>
        public VendasController(IVendasService vendasService) : base()
        {
            _vendasService = vendasService;
        }

        /// <summary>
        /// Atualizar desconto na tabela wsLinear_descontos e inserir na tabela VendasDescontos
        /// </summary>
        /// <returns></returns>
        [HttpPost]
        [Route("desconto")]
        public async Task<HttpResponseMessage> PostDesconto([FromBody] DescontoDto desconto)
        {
            // Although the action is async, it awaits nothing, so the service call runs
            // synchronously on the request thread.
            try
            {
                 _vendasService.InserirDesconto(desconto);

                 return Request.CreateResponse(HttpStatusCode.OK);

            }
            catch (CustomHTTPException e)
            {
                return e.Response;
            }
        }

        [HttpPost]
        [Route("descontos")]
        public async Task<HttpResponseMessage> PostDescontos([FromBody] List<DescontoDto> descontos)
        {
            try
            {
                _vendasService.InserirDescontos(descontos);

                return Request.CreateResponse(HttpStatusCode.OK);

            }
            catch (CustomHTTPException e)
            {
                return e.Response;
            }
        }
    }
}
