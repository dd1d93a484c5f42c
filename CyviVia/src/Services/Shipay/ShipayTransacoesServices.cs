/*
 * Wraps each call to the payment provider's HTTP API, identified by a store branch (filial) and a
 * register (caixa), for listing wallets and for creating, querying, cancelling and refunding
 * orders, including Pix orders on the orderv route. Every public method follows the same path: get
 * a client from Singletons.Http, build the URL from the integration's base URL, send the request,
 * pass the response through ValidaResponse, then deserialize the body into the return type.
 * Failures are logged and rethrown unchanged: BusinessException as a warning and anything else as
 * an error.
 */
using CalmeNo.Enums;
using CalmeNo.Exceptions;
using CalmeNo.Extensions;
using CalmeNo.Interfaces;
using RenveLio.Logging;
using CalmeNo.Logging.Shipay;
using CalmeNo.Model;
using CalmeNo.Model.Shipay;
using CyviVia.Model.Shipay;
using CyviVia.Model.Shipay.Responses;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Order = CalmeNo.Model.Shipay.Order;

namespace CyviVia.Services.Shipay
{
    /// <summary>
    /// Holds no per-request state beyond the integration settings, so one instance can serve many
    /// calls for the branch it was built with.
    /// </summary>
    public class ShipayTransacoesServices : ITransacoesServices
    {
        /// <summary>
        /// Provides BaseUrl for every route; it is fixed at construction and not changed
        /// afterwards.
        /// </summary>
        private readonly Integracao _integracao;

        /// <summary>
        /// The branch given here only selects the integration settings (base URL); each method
        /// still takes its own filial, which is used to pick the HTTP client and to fill the log
        /// messages.
        /// </summary>
        public ShipayTransacoesServices(int filial)
        {
            _integracao = new Integracao(Pagamento.SHIPAY, filial);
        }

        /// <summary>
        /// Returns the wallets the provider reports for this register, from the v1/wallets route
        /// rather than the unversioned routes used by the order methods.
        /// </summary>
        public List<Wallet> ListarCarteiras(string caixa, int filial)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Buscando Carteiras disponíveis para o Caixa {caixa} - Loja {filial}");

                // A client is obtained per call from Singletons.Http keyed by branch and register,
                // so credentials or headers tied to that pair come with it.
                var response = Singletons.Http(filial, caixa).GetResponse(_integracao.BaseUrl.CombineUrl("v1/wallets"));
                ValidaResponse(response);

                return DeserializarResponse<List<Wallet>>(response);
            }
            catch (BusinessException ex)
            {
                // The first catch takes only BusinessException, so those are logged as warnings;
                // any other exception falls to the second catch and is logged as an error.
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar as carteiras disponíveis para o Caixa {caixa} - Loja {filial}");
                // A bare throw rethrows the same exception with its original stack trace, so
                // callers see the failure from ValidaResponse or the HTTP layer, not a wrapped
                // one.
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao buscar as carteiras disponíveis para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Creates a payment by posting the serialized order to the order route; order must not be
        /// null, since OrderRef is read for the log before the request.
        /// </summary>
        public OrderResponse RealizarPagamento(string caixa, int filial, Order order)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando criação de pagamento do rv {order.OrderRef} do Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);
                // The whole Order object is sent as the JSON body, so every serializable property
                // reaches the API as named by the JSON settings on that type.
                var body = JsonConvert.SerializeObject(order);
                var response = http.Post(_integracao.BaseUrl.CombineUrl("order"), null, true, body);
                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar a criação do pagamento do rv {order.OrderRef} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao realizar a criação do pagamento do rv {order.OrderRef} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Cancels an order by sending DELETE to order/{orderId} with no body; refunds use the same
        /// verb on a deeper path.
        /// </summary>
        public OrderResponse CancelarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando cancelamento de pagamento do pagamento {orderId} do Caixa {caixa} - Loja {filial}");

                // For example, orderId "abc" yields BaseUrl combined with order and abc, i.e. a
                // request to .../order/abc.
                var response = Singletons.Http(filial, caixa).Delete(_integracao.BaseUrl.CombineUrl("order", orderId));
                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar o cancelamento do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao realizar o cancelamento do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Requests a refund with no amount in the body, unlike ReembolsarValorPagamento, which
        /// sends one on the same route.
        /// </summary>
        public OrderResponse ReembolsarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando reembolso de pagamento do pagamento {orderId} do Caixa {caixa} - Loja {filial}");

                // The extra refund segment is what sets this apart from CancelarPagamento; both
                // use DELETE.
                var response = Singletons.Http(filial, caixa).Delete(_integracao.BaseUrl.CombineUrl("order", orderId, "refund"));
                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar o reembolso do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao realizar o reembolso do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Reads an order's current state and maps it to OrderInfo rather than OrderResponse;
        /// unlike most methods here, it logs nothing before the request.
        /// </summary>
        public OrderInfo BuscarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                var response = Singletons.Http(filial, caixa).GetResponse(_integracao.BaseUrl.CombineUrl("order", orderId));
                ValidaResponse(response);

                return DeserializarResponse<OrderInfo>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar o pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao buscar o pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Refunds a given amount of an order by sending DELETE with a JSON body, on the same route
        /// as the refund with no amount.
        /// </summary>
        public OrderResponse ReembolsarValorPagamento(string caixa, int filial, string orderId, decimal valor)
        {
            try
            {
                // The value is formatted with the current culture, so the decimal separator in the
                // log depends on the machine settings.
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando solicitação de reembolso no valor de R${valor} do pagamento {orderId} - Caixa {caixa} - Loja {filial}");

                // The amount is wrapped in an Amount object before serialization, so the body is
                // that object's JSON rather than a bare number.
                var response = Singletons.Http(filial, caixa).Delete(_integracao.BaseUrl.CombineUrl("order", orderId, "refund"), JsonConvert.SerializeObject(new Amount(valor)));
                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao reembolsar R${valor} do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao reembolsar R${valor} do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Creates a Pix payment with a variable expiration by posting to the orderv route; queries
        /// for such orders must also use orderv.
        /// </summary>
        public OrderResponse CriarPagamentoPixComExpiracaoVariavel(string caixa, int filial, OrderVariableExpiration order)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando solicitação de criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}");

                var response = Singletons.Http(filial, caixa).Post(_integracao.BaseUrl.CombineUrl("orderv"), null, true, JsonConvert.SerializeObject(order));
                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao solicitar a criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao solicitar a criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// Same as BuscarPagamento but on the orderv route, for orders created by
        /// CriarPagamentoPixComExpiracaoVariavel.
        /// </summary>
        public OrderInfo BuscarPagamentoPixComExpiracaoVariavel(string caixa, int filial, string orderId)
        {
            try
            {
                var response = Singletons.Http(filial, caixa).GetResponse(_integracao.BaseUrl.CombineUrl("orderv", orderId));
                ValidaResponse(response);

                return DeserializarResponse<OrderInfo>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar o pagamento {orderId} Pix Com Expiração Variável - Caixa {caixa} - Loja {filial}");
                throw;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"Ocorreu um erro ao buscar o pagamento {orderId} Pix Com Expiração Variável - Caixa {caixa} - Loja {filial}");
                throw;
            }
        }

        /// <summary>
        /// 400, 401, 402, 403, 404 and 500 become exceptions. Any other status passes untouched,
        /// so the caller deserializes that body as if the call had succeeded.
        /// </summary>
        private void ValidaResponse(HttpResponseMessage response)
        {
            // 404 and 403 throw without reading the body, while 400, 401, 402 and 500 try to read
            // the error details first.
            switch (response.StatusCode)
            {
                case HttpStatusCode.NotFound:
                    throw new CalmeNo.Exceptions.Shipay.OrderNaoEncontradaException();
                case HttpStatusCode.BadRequest:
                case HttpStatusCode.Unauthorized:
                case HttpStatusCode.PaymentRequired:
                    // TryGetContentValue tries to read the content as HttpError; if it cannot,
                    // erroRequisicao stays null and the exception gets null message and detail
                    // through the null-conditional operators.
                    response.TryGetContentValue(out HttpError erroRequisicao);
                    throw new CalmeNo.Exceptions.Shipay.ShipayInternalException(erroRequisicao?.Message, erroRequisicao?.MessageDetail);
                case HttpStatusCode.Forbidden:
                    throw new CalmeNo.Exceptions.Shipay.UsuarioNaoAutorizadoException();
                case HttpStatusCode.InternalServerError:
                    response.TryGetContentValue(out HttpError error);
                    throw new CalmeNo.Exceptions.Shipay.ShipayInternalException(error?.Message, error?.MessageDetail);
            }
        }

        /// <summary>
        /// Reads the whole body as a string and hands it to the shared JSON helper; it is called
        /// only after ValidaResponse has not thrown.
        /// </summary>
        private T DeserializarResponse<T>(HttpResponseMessage response)
        {
            // Result blocks the calling thread until the body is read, which keeps the public
            // methods synchronous; an exception from the read surfaces here wrapped in an
            // AggregateException.
            return EvneNex.Model.BaseModel.DeserializeJSon<T>(response.Content.ReadAsStringAsync().Result);
        }
    }
}
