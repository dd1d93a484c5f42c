/*
 * Bridges point-of-sale requests to the CresceVendas integration services. It starts a transaction
 * from a cart, concludes a sale, checks a balance and sends a coupon synchronously as a purchase
 * export. Services arrive through constructor injection. Each action wraps its call in
 * PrepararResult, which converts business, validation, upstream HTTP and unexpected errors into
 * distinct status codes.
 */
using ZenriVan.Enums;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.V2;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Web.Http;
using System.Net;
using System.Net.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;
using MideZo.Models.Geral;
using ZenriVan.Exceptions;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.Integracoes.CresceVendas
{
    [RoutePrefix("api/CresceVendas/CresceVendasTransacoes")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse((HttpStatusCode)422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class CresceVendasTransacoesController : LogServidorController
    {
        private readonly ICresceVendasTransacoesService _transacoesService;
        private readonly IConclusaoVendaService _conclusaoVendaService;

        public CresceVendasTransacoesController(ICresceVendasTransacoesService transacoesService, IConclusaoVendaService conclusaoVendaService)
        {
            _transacoesService = transacoesService;
            _conclusaoVendaService = conclusaoVendaService;
        }


        [HttpPost()]
        [Route("iniciar/{loja}/{rv}/{caixa}")]
        public HttpResponseMessage Iniciar([FromBody]CarrinhoDto carrinho, int loja, string rv, string caixa)
        {
            // GetAwaiter().GetResult() blocks until the task finishes and rethrows the original
            // exception rather than an AggregateException, so the typed catch blocks in
            // PrepararResult still match. The route values are reordered to fit the service
            // signature (cart, rv, caixa, loja).
            var response = PrepararResult(() => _transacoesService.IniciarTransacao(carrinho, rv, caixa, loja).GetAwaiter().GetResult());

            return response;
        }

        [HttpPost]
        [SwaggerResponse(HttpStatusCode.OK, "Concluir Transacao", typeof(bool))]
        [Route("Concluir/{loja}/{id}")]
        public HttpResponseMessage Concluir([FromBody] ConclusaoVenda conclusao, int loja, string id)
        {
            // Unlike the neighbouring actions, this call is not followed by
            // GetAwaiter().GetResult(). Its return value goes straight into the response.
            var response = PrepararResult(() => _conclusaoVendaService.ProcessarConclusaoVenda(conclusao, id, loja));

            return response;
        }

        [HttpPost()]
        [SwaggerResponse(HttpStatusCode.OK, "Consultar Saldo", typeof(SaldoResponse))]
        [Route("ConsultarSaldo/{loja}/{id}")]
        public HttpResponseMessage ConsultarSaldo([FromBody]Saldo saldo, int loja, string id)
        {
            var response = PrepararResult(() => _transacoesService.ConsultarSaldo(saldo, id, loja).GetAwaiter().GetResult());

            return response;
        }

        [HttpPost]
        [SwaggerResponse(HttpStatusCode.OK, "Envio de Cupom Sincrono", typeof(ZenriVan.Models.iDever.Responses.TopResponse))]
        [Route("sincrono")]
        public HttpResponseMessage EnviarCompra([FromBody] Cupom cupom)
        {
            // The export type is fixed to Compra, so this endpoint only sends coupons as
            // purchases.
            return PrepararResult(() => _transacoesService.ProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.Compra).GetAwaiter().GetResult());
        }

        /// <summary>
        /// Catch clauses are tried from most to least specific. BusinessException and
        /// HttpPostException are therefore handled before the general handler that produces 500.
        /// </summary>
        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {
                // Body-bound models such as CarrinhoDto that fail validation stop here with 422,
                // before any service call runs.
                if (!ModelState.IsValid)
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));

                return Request.CreateResponse(HttpStatusCode.OK, action());
            }
            catch (BusinessException ex)
            {
                HttpResponseMessage retorno = null;
                // CamposInvalidosException is tested inside the BusinessException handler. It gets
                // 422, while every other business error gets 400, and both use the same response
                // body type.
                if (ex is CamposInvalidosException)
                    retorno = Request.CreateResponse((HttpStatusCode)422, new BusinessExceptionResponse(ex));
                else
                    retorno = Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(ex));

                return retorno;
            }

            catch (HttpPostException ex)
            {
                // The upstream JSON text is parsed so it is written back as a JSON structure
                // rather than an escaped string, and the upstream status code is reused. The cast
                // to object keeps the CreateResponse call statically bound instead of dispatched
                // dynamically.
                dynamic response = Newtonsoft.Json.JsonConvert.DeserializeObject(ex.GenericResponse.JsonResponse);
                return Request.CreateResponse(ex.GenericResponse.StatusCode, (object)response); 
            }
            catch (Exception ex)
            {
                // Any other failure becomes 500, still wrapped in BusinessExceptionResponse like
                // the 400 and 422 cases.
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(ex));
            }
        }

    }
}
