/*
 * Offers Shipay payment operations for a store (loja) and cash register (caixa): listing wallets,
 * requesting, cancelling, refunding and querying a payment. Every action builds a new
 * ShipayTransacoesServices for the loja in the route, calls one method with caixa, loja and the
 * order data, and lets the private PrepararResult turn the outcome into an HTTP response.
 * PrepararResult checks model binding first, answers 200 with the service result, and maps
 * exceptions to 400 or 500 bodies wrapped in BusinessExceptionResponse.
 */
using CalmeNo.Exceptions;
using CalmeNo.Exceptions.Shipay;
using CalmeNo.Model.Shipay;
using CyviVia.Model.Shipay;
using CyviVia.Model.Shipay.Responses;
using CyviVia.Services.Shipay;
using Swashbuckle.Swagger.Annotations;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.Pagamentos.Shipay.Transacoes
{
    [RoutePrefix("api/Shipay/Transacoes")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse((HttpStatusCode)422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class TransacoesController : LogServidorController
    {
        private readonly ShipayTransacoesServices _transacoesServices;

        public TransacoesController()
        {
        }

        [HttpGet]
        [Route("Carteiras/{loja}/{caixa}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de carteiras", typeof(IEnumerable<Wallet>))]
        public HttpResponseMessage GetCarteiras(int loja, string caixa)
        {
            return this.PrepararResult(() =>
            {
                // The service is constructed per request with loja, and loja is passed again to
                // the method itself.
                return new ShipayTransacoesServices(loja).ListarCarteiras(caixa, loja);
            });
        }

        [HttpPost]
        [Route("Pagamento/{loja}/{caixa}")]
        [SwaggerResponse(HttpStatusCode.OK, "Solicitação de pagamento Realizada", typeof(IEnumerable<OrderResponse>))]
        public HttpResponseMessage PostPagamento(int loja, string caixa, [FromBody] Order order)
        {
            return this.PrepararResult(() =>
            {
                return new ShipayTransacoesServices(loja).RealizarPagamento(caixa, loja, order);
            });
        }

        [HttpDelete]
        [Route("Pagamento/{loja}/{caixa}/{orderId}")]
        [SwaggerResponse(HttpStatusCode.OK, "Solicitação de cancelamento realizado", typeof(IEnumerable<OrderResponse>))]
        public HttpResponseMessage DeletePagamento(int loja, string caixa, string orderId)
        {
            return this.PrepararResult(() =>
            {
                // Shares its URL template with GetPagamento; the HTTP verb alone picks which
                // action runs.
                return new ShipayTransacoesServices(loja).CancelarPagamento(caixa, loja, orderId);
            });
        }

        /// <summary>
        /// The literal reembolso segment gives this route one more segment than the cancel route,
        /// so the two never match the same URL.
        /// </summary>
        [HttpDelete]
        [Route("Pagamento/reembolso/{loja}/{caixa}/{orderId}")]
        [SwaggerResponse(HttpStatusCode.OK, "Solicitação de reembolso realizado", typeof(IEnumerable<OrderResponse>))]
        public HttpResponseMessage DeleteReembolsoPagamento(int loja, string caixa, string orderId)
        {
            return this.PrepararResult(() =>
            {
                return new ShipayTransacoesServices(loja).ReembolsarPagamento(caixa, loja, orderId);
            });
        }

        [HttpGet]
        [Route("Pagamento/{loja}/{caixa}/{orderId}")]
        [SwaggerResponse(HttpStatusCode.OK, "Solicitação de cancelamento realizado", typeof(IEnumerable<OrderInfo>))]
        public HttpResponseMessage GetPagamento(int loja, string caixa, string orderId)
        {
            return this.PrepararResult(() =>
            {
                return new ShipayTransacoesServices(loja).BuscarPagamento(caixa, loja, orderId);
            });
        }

        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {
                // Binding errors are reported as 422 before action is invoked, so the service is
                // not called with an invalid body.
                if (!ModelState.IsValid)
                {
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));
                }

                // action runs only here, inside the try, so any exception it throws reaches the
                // catch clauses below.
                return Request.CreateResponse(HttpStatusCode.OK, action());
            }
            catch (BusinessException bx)
            {
                return Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(bx));
            }
            catch (ShipayInternalException sie)
            {
                // Only the exception's BusinessMessage reaches the client, not the exception
                // itself.
                return Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(sie.BusinessMessage));
            }
            catch (Exception ex)
            {
                // The catch-all must stay last, since C# rejects a clause already covered by an
                // earlier one; anything not handled above becomes a 500.
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(ex));
            }
        }
    }
}
