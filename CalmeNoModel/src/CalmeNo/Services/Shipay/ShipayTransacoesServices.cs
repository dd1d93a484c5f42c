/*
 * Calls the Shipay payment API for one point-of-sale register: it lists wallets, creates, queries,
 * cancels and refunds orders, and has a separate pair of calls for orders with variable
 * expiration. Each public method gets an HTTP client from Singletons.Http for the given filial and
 * caixa and builds its URL from the BaseUrl of the shared _integracao. It then sends the request
 * and runs ValidaResponse, which turns error statuses into exceptions, before DeserializarResponse
 * reads the body. Failures inside each try block are logged and turned into a null return, so
 * callers see null rather than an exception.
 */
using CalmeNo.Exceptions;
using CalmeNo.Exceptions.Shipay;
using CalmeNo.Extensions;
using CalmeNo.Interfaces;
using RenveLio.Logging;
using CalmeNo.Logging.Shipay;
using CalmeNo.Model;
using CalmeNo.Model.Shipay;
using CalmeNo.Model.Shipay.Responses;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using GalvaLia.Data.Model;

namespace CalmeNo.Services.Shipay
{
    /// <summary>
    /// Implements ITransacoesServices and keeps no per-call state besides the Integracao built in
    /// the constructor; the register and store come in as arguments on every call.
    /// </summary>
    public class ShipayTransacoesServices : ITransacoesServices
    {
        /// <summary>
        /// Supplies BaseUrl for every endpoint below and is readonly, so it stays the one built in
        /// the constructor for the object's lifetime.
        /// </summary>
        private readonly Integracao _integracao;

        public ShipayTransacoesServices()
        {
            // Built for the SHIPAY payment kind, and every URL this class requests is rooted at
            // its BaseUrl.
            _integracao = new Integracao(Enums.Pagamento.SHIPAY, 1);
        }

        /// <summary>
        /// Busca as carteiras disponíveis no 'ShipayPIX'. 
        /// </summary>
        /// <remarks>
        /// Utilizado para finalização de venda através da Shipay
        /// </remarks>
        public List<Carteira> ListarCarteiras(string caixa, int filial)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Buscando Carteiras disponíveis para o Caixa {caixa} - Loja {filial}");

                // The client is requested from Singletons.Http for this filial and caixa on every
                // call rather than kept in a field.
                var response = Singletons.Http(filial, caixa)
                    .GetResponse(_integracao.BaseUrl.CombineUrl(EndPoints.WALLETS));

                // This must run before deserializing: an error status throws here, so an error
                // body is never read as a wallet list.
                ValidaResponse(response);

                return DeserializarResponse<List<Carteira>>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar as carteiras disponíveis para o Caixa {caixa} - Loja {filial}");
                // Null here is distinct from an empty list, so callers need a null check before
                // iterating.
                return null;
            }
            catch (Exception ex)
            {
                // Network failures and any exception that is not a BusinessException end up here
                // and are logged as errors with the extra true argument, and the method still
                // returns null.
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao buscar as carteiras disponíveis para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Cria o pagamento da venda realizada.
        /// </summary>
        public OrderResponse RealizarPagamento(string caixa, int filial, Order order)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando criação de pagamento do rv {order.OrderRef} do Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);

                // The whole Order is serialized with Newtonsoft as the request body, so its JSON
                // property names come from whatever attributes Order declares.
                var content = JsonConvert.SerializeObject(order);

                var response = http.Post(_integracao.BaseUrl.CombineUrl(EndPoints.ORDER), null, true, content, false);

                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar a criação do pagamento do rv {order.OrderRef} para o Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao realizar a criação do pagamento do rv {order.OrderRef} para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Envia uma solicitação para cancelar o pagamento realizado com a Shipay.
        /// </summary>
        public OrderResponse CancelarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando cancelamento de pagamento do pagamento {orderId} do Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);

                // Cancelling is a DELETE on the ORDER path with the orderId appended and no body,
                // while ReembolsarPagamento adds the REFUND segment after the id.
                var response = http.Delete(_integracao.BaseUrl.CombineUrl(EndPoints.ORDER, orderId));

                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar o cancelamento do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao realizar o cancelamento do pagamento {orderId} para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Envia uma solicitação para reembolsar o pagamento realizado com a Shipay.
        /// </summary>
        public OrderResponse ReembolsarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando reembolso de pagamento do pagamento {orderId} do Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);

                // This is the same DELETE verb as the cancel call, but the URL gets
                // EndPoints.REFUND after the orderId, and no body is sent, unlike
                // ReembolsarValorPagamento, which sends an amount to this same URL.
                var response = http.Delete(_integracao.BaseUrl.CombineUrl(EndPoints.ORDER, orderId, EndPoints.REFUND));

                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao realizar o reembolso do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao realizar o reembolso do pagamento {orderId} para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Busca as informações do pagamento informado.
        /// O retorno é utilizado para informar o cliente com a imagem qr code ('imageUrl') ou o link para os wallets ('walletUrls')
        /// </summary>
        public OrderInfo BuscarPagamento(string caixa, int filial, string orderId)
        {
            try
            {
                // Unlike the other public methods, this one writes no information log before the
                // request, so a successful lookup leaves no entry from this method.
                var response = Singletons.Http(filial, caixa)
                    .GetResponse(_integracao.BaseUrl.CombineUrl(EndPoints.ORDER, orderId));

                ValidaResponse(response);

                return DeserializarResponse<OrderInfo>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar o pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet -  Ocorreu um erro ao buscar o pagamento {orderId} para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Solicita um reembolso no valor informado para o pagamento realizado com a Shipay
        /// </summary>
        public OrderResponse ReembolsarValorPagamento(string caixa, int filial, string orderId, decimal valor)
        {
            try
            {
                // valor is formatted with the current culture, so 25.9m may appear in the log as
                // R$25.9 or R$25,9 depending on the machine.
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando solicitação de reembolso no valor de R${valor} do pagamento {orderId} - Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);

                // For example, valor 25.90 is wrapped in Amount(25.90) and serialized to JSON, and
                // that JSON becomes the body of the DELETE on the refund URL.
                var content = JsonConvert.SerializeObject(new Amount(valor));

                // The JSON is passed as the second argument, followed by null and true, which is a
                // different order from the Post calls, where content is the fourth argument.
                var response = http.Delete(_integracao.BaseUrl.CombineUrl(EndPoints.ORDER, orderId, EndPoints.REFUND), content, null, true);

                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao reembolsar R${valor} do pagamento {orderId} para o Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao reembolsar R${valor} do pagamento {orderId} para o Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }
        /// <summary>
        /// Cria o pagamento da venda realizada com Expiração Variável.
        /// </summary>
        public OrderResponse CriarPagamentoPixComExpiracaoVariavel(string caixa, int filial, OrderVariableExpiration order)
        {
            try
            {
                Logger<ShipayDatabaseLogger>.LogInformation($"Iniciando solicitação de criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}");

                var http = Singletons.Http(filial, caixa);

                var content = JsonConvert.SerializeObject(order);

                // This posts to EndPoints.ORDERV instead of EndPoints.ORDER, which is the same
                // path BuscarPagamentoPixComExpiracaoVariavel reads from.
                var response = http.Post(_integracao.BaseUrl.CombineUrl(EndPoints.ORDERV), null, true, content, false);

                ValidaResponse(response);

                return DeserializarResponse<OrderResponse>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao solicitar a criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao solicitar a criação de pagamento Pix Com Expiração Variável do RV {order.OrderRef} - Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }

        /// <summary>
        /// Busca as informações do pagamento Pix informado.
        /// O retorno é utilizado para informar o cliente com a imagem qr code ('imageUrl') ou o link para os wallets ('walletUrls')
        /// </summary>
        public OrderInfo BuscarPagamentoPixComExpiracaoVariavel(string caixa, int filial, string orderId)
        {
            try
            {
                var response = Singletons.Http(filial, caixa)
                    .GetResponse(_integracao.BaseUrl.CombineUrl(EndPoints.ORDERV, orderId));

                ValidaResponse(response);

                return DeserializarResponse<OrderInfo>(response);
            }
            catch (BusinessException ex)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(ex, $"Ocorreu um erro tratado ao buscar o pagamento {orderId} Pix Com Expiração Variável - Caixa {caixa} - Loja {filial}");
                return null;
            }
            catch (Exception ex)
            {
                Logger<ShipayDatabaseLogger>.LogError(ex, $"PDV sem Internet - Ocorreu um erro ao buscar o pagamento {orderId} Pix Com Expiração Variável - Caixa {caixa} - Loja {filial}", true);
                return null;
            }
        }

        /// <summary>
        /// Valida o retorno da requisição, caso contenha algum erro, uma exceção será gerada e identificada para tratamento no frontend.
        /// </summary>
        private void ValidaResponse(HttpResponseMessage response)
        {
            // Only 400, 401, 402, 403, 404 and 500 raise exceptions here. Any status not listed
            // returns normally, so the caller goes on to deserialize that body into its success type.
            switch (response.StatusCode)
            {
                // A 403 throws without reading the body, so any detail the server sent is not
                // passed on.
                case HttpStatusCode.Forbidden:
                    throw new UsuarioNaoAutorizadoException();
                case HttpStatusCode.InternalServerError:
                    // If the body cannot be read as an HttpError, TryGetContentValue leaves error
                    // null, and the ?. operators then give the exception a null message and a null
                    // detail.
                    response.TryGetContentValue<System.Web.Http.HttpError>(out var error);
                    throw new ShipayInternalException(error?.Message, error?.MessageDetail);
                case HttpStatusCode.NotFound:
                    // A 404 also skips the body and maps to its own exception type, so callers can
                    // tell a missing order apart from other failures.
                    throw new OrderNaoEncontradaException();
                // These codes read the error body the same way as a 500 and raise an exception,
                // so the body never goes on to deserialization.
                case HttpStatusCode.BadRequest:
                case HttpStatusCode.Unauthorized:
                case HttpStatusCode.PaymentRequired:
                    response.TryGetContentValue<System.Web.Http.HttpError>(out var erroRequisicao);
                    throw new ShipayInternalException(erroRequisicao?.Message, erroRequisicao?.MessageDetail);
            }
        }

        /// <summary>
        /// Converte o conteudo do retorno da requisição no objeto informado.
        /// </summary>
        private T DeserializarResponse<T>(HttpResponseMessage response) => BaseModel.DeserializeJSon<T>(response.Content.ReadAsStringAsync().Result);
    }
}
