/*
 * Sends JSON POST and GET requests to an external integration whose base URL and settings are
 * loaded per branch, logs each call and turns non-success replies into exceptions. Each protected
 * Execute method builds a fresh HttpClient through CarregarHttpClient and passes it to
 * ExecutePostInternal or ExecuteGetInternal. It then checks the returned RequestResponse and
 * either throws HttpPostException or deserializes the body into the caller's GenericResponse
 * subtype. The integration type and version given to the constructor are shared by all calls and,
 * with the branch, select the configuration the repository returns. The client is disposed when
 * each call ends, so no connection state carries between requests.
 */
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Locales.pt_br;
using ZenriVan.Models;
using GalnoNor.Models;
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using SimpleInjector;
using System.Net.Http.Headers;
using ZenriVan.Enums;
using System.Net;
using GalnoNor.Services;

namespace ZenriVan.Services
{
    public abstract class BaseService<T> where T : IIntegracaoCredentials, new()
    {
        /// <summary>
        /// Optional callback run on every new client after its base address is set; it receives the
        /// loaded integration record so it can configure the client from it. When null, requests go
        /// out with only the base address set.
        /// </summary>
        private readonly Action<HttpClient, Integracao<T>> _authorization;
        private readonly TipoIntegracao _tipoIntegracao;
        private IIntegracaoRepository _integracaoRepository;
        /// <summary>
        /// Forwarded unchanged to CarregarIntegracao together with the integration type and branch,
        /// so it is part of what selects the configuration record.
        /// </summary>
        private readonly string _versao = "";
        /// <summary>
        /// Carries the raw body, status code and success flag out of the internal request methods.
        /// The callers then decide whether to throw or deserialize without holding on to the
        /// HttpResponseMessage.
        /// </summary>
        private class RequestResponse
        {
            public RequestResponse(string responseJson, HttpStatusCode statusCode, bool isSuccessStatusCode)
            {
                ResponseJson = responseJson;
                StatusCode = statusCode;
                IsSuccessStatusCode = isSuccessStatusCode;
            }

            public string ResponseJson { get; set; }
            public HttpStatusCode StatusCode { get; set; }
            public bool IsSuccessStatusCode { get; set; }
        }

        public BaseService(TipoIntegracao tipoIntegracao, IIntegracaoRepository integracaoRepository, string versao = "", Action<HttpClient, Integracao<T>> authorization = null)
        {
            this._integracaoRepository = integracaoRepository;
            this._tipoIntegracao = tipoIntegracao;
            this._authorization = authorization;
            this._versao = versao;
        }

        /// <summary>
        /// Serializes the body, posts it and deserializes a success reply into T2, also storing the
        /// sent JSON and the raw reply on it for callers. A non-success status throws
        /// HttpPostException carrying a "base -&gt; endpoint" description, the request, the reply
        /// and the status. Transport errors propagate from ExecutePostInternal after being logged
        /// there.
        /// </summary>
        protected async Task<T2> ExecutePost<T2>(object requestBody, string endPoint, int filial) where T2 : GenericResponse
        {
            using (HttpClient httpClient = CarregarHttpClient(filial))
            {
                var requestBodyJson = JsonConvert.SerializeObject(requestBody);
                var result = await ExecutePostInternal(requestBodyJson, endPoint, httpClient, filial);
                if (!result.IsSuccessStatusCode)
                {
                    throw new HttpPostException(
                        new GenericResponse(httpClient.BaseAddress?.ToString() + " -> " + endPoint, requestBodyJson,
                            result.ResponseJson, result.StatusCode));
                }
                var response = JsonConvert.DeserializeObject<T2>(result.ResponseJson);
                response.RequestBody = requestBodyJson;
                response.JsonResponse = result.ResponseJson;
                return response;
            }
        }

        /// <summary>
        /// Same flow as the generic overload, for calls whose reply body is not needed: a success
        /// returns only the status code, and anything else throws HttpPostException.
        /// </summary>
        protected async Task<HttpStatusCode> ExecutePost(object requestBody, string endPoint, int filial)
        {
            using (HttpClient httpClient = CarregarHttpClient(filial))
            {
                var requestBodyJson = JsonConvert.SerializeObject(requestBody);
                var result = await ExecutePostInternal(requestBodyJson, endPoint, httpClient, filial);
                if (!result.IsSuccessStatusCode)
                {
                    throw new HttpPostException(
                        new GenericResponse(httpClient.BaseAddress?.ToString() + " -> " + endPoint, requestBodyJson,
                            result.ResponseJson, result.StatusCode));
                }
                return result.StatusCode;
            }
        }

        /// <summary>
        /// Performs the POST and logs it without judging the status; callers decide what a failure
        /// status means. One correlation id per call ties the start, completion and failure log
        /// entries together.
        /// </summary>
        private async Task<RequestResponse> ExecutePostInternal(string requestJson, string endPoint,
            HttpClient httpClient, int filial)
        {
            var correlationId = Guid.NewGuid().ToString();

            try
            {
                StructuredLogger.LogEstruturado(
                    LogLevel.Information,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} realizando POST request para {endPoint} ",
                    filial,
                    correlationId,
                    operation: "ExecutePostInternal",
                    metodoHttp: "POST"
                );

                // The body is sent as UTF-8 with content type application/json. endPoint is
                // resolved against BaseAddress by standard URI rules, so if the base lacks a
                // trailing slash, a relative endpoint replaces the base's last path segment.
                var content = new StringContent(requestJson, Encoding.UTF8, "application/json");
                var response = httpClient.PostAsync(endPoint, content).Result;

                // The reply body is read whatever the status, so error payloads reach the
                // exception built by the caller.
                var responseJson = await response.Content.ReadAsStringAsync();

                // log registro
                StructuredLogger.LogEstruturado(
                    LogLevel.Information,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} POST request para {endPoint} finalizada com status {(int)response.StatusCode} ",
                    filial,
                    correlationId,
                    operation: "ExecutePostInternal",
                    metodoHttp: "POST",
                    tempoRespostaMs: 0,
                    extraInfo: new { TipoIntegracao = _tipoIntegracao.ToString(), Response = responseJson, HttpStatusCode = response.StatusCode }
                );

                return new RequestResponse(responseJson, response.StatusCode, response.IsSuccessStatusCode);
            }
            catch (HttpRequestException ex)
            {
                // Network-level failures also log the request JSON so the failed payload can be
                // traced; the general handler below leaves it out.
                var extraInfo = new
                {
                    TipoIntegracao = _tipoIntegracao.ToString(),
                    RequestBody = requestJson
                };

                StructuredLogger.LogEstruturado(
                    LogLevel.Error,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} falha ao realizar POST request para {endPoint} - {ex.Message} ",
                    filial,
                    correlationId,
                    operation: "ExecutePostInternal",
                    metodoHttp: "POST",
                    ex: ex,
                    extraInfo: extraInfo
                );

                // throw; rethrows the same exception with its original stack trace, so callers see
                // the real error after it has been logged.
                throw;
            }
            catch (Exception ex)
            {
                StructuredLogger.LogEstruturado(
                    LogLevel.Error,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} falha ao realizar POST request para {endPoint} - {ex.Message} ",
                    filial,
                    correlationId,
                    operation: "ExecutePostInternal",
                    metodoHttp: "POST",
                    ex: ex
                );

                throw;
            }
        }

        /// <summary>
        /// GET counterpart of the generic ExecutePost. No body is sent, so the exception's
        /// GenericResponse is built without request JSON and the result only gets JsonResponse set.
        /// The description marks the call with " -&gt; GET ".
        /// </summary>
        protected async Task<T2> ExecuteGet<T2>(string endPoint, int filial) where T2 : GenericResponse
        {
            using (HttpClient httpClient = CarregarHttpClient(filial))
            {
                var result = await ExecuteGetInternal(endPoint, httpClient, filial);
                if (!result.IsSuccessStatusCode)
                {
                    throw new HttpPostException(
                        new GenericResponse(httpClient.BaseAddress?.ToString() + " -> GET " + endPoint, result.ResponseJson, result.StatusCode));
                }
                var response = JsonConvert.DeserializeObject<T2>(result.ResponseJson);
                response.JsonResponse = result.ResponseJson;
                return response;
            }
        }

        private async Task<RequestResponse> ExecuteGetInternal(string endPoint, HttpClient httpClient, int filial)
        {
            var correlationId = Guid.NewGuid().ToString();

            try
            {
                StructuredLogger.LogEstruturado(
                    LogLevel.Information,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} realizando GET request para {endPoint}",
                    filial,
                    correlationId,
                    operation: "ExecuteGetInternal",
                    metodoHttp: "GET"
                );

                var response = httpClient.GetAsync(endPoint).Result;
                var responseJson = await response.Content.ReadAsStringAsync();

                // log registro
                StructuredLogger.LogEstruturado(
                    LogLevel.Information,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} GET request para {endPoint} finalizada com status {(int)response.StatusCode}",
                    filial,
                    correlationId,
                    operation: "ExecuteGetInternal",
                    metodoHttp: "GET",
                    tempoRespostaMs: response.RequestMessage?.Headers.Date?
                        .Subtract(DateTime.UtcNow)
                        .TotalMilliseconds is double delta ? (int?)delta : null,
                    extraInfo: new { TipoIntegracao = _tipoIntegracao.ToString(), Response = responseJson, HttpStatusCode = response.StatusCode }
                );

                return new RequestResponse(responseJson, response.StatusCode, response.IsSuccessStatusCode);
            }
            catch (HttpRequestException ex)
            {
                // There is no request body to attach here, so only the integration type is added,
                // unlike the POST handler.
                var extraInfo = new
                {
                    TipoIntegracao = _tipoIntegracao.ToString()
                };

                StructuredLogger.LogEstruturado(
                    LogLevel.Error,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} falha ao realizar GET request para {endPoint} - {ex.Message}",
                    filial,
                    correlationId,
                    operation: "ExecuteGetInternal",
                    metodoHttp: "GET",
                    ex: ex,
                    extraInfo: extraInfo
                );

                throw;
            }
            catch (Exception ex)
            {
                StructuredLogger.LogEstruturado(
                    LogLevel.Error,
                    StructuredLogger.Modulo.INTEGRACOES,
                    $"{_tipoIntegracao} falha ao realizar GET request para {endPoint} - {ex.Message}",
                    filial,
                    correlationId,
                    operation: "ExecuteGetInternal",
                    metodoHttp: "GET",
                    ex: ex
                );

                throw;
            }
        }

        /// <summary>
        /// Loads the integration record for this service's type, the given branch and the version
        /// each time a client is built. new Uri throws if BaseUrl is null or not an absolute URI,
        /// before any request is sent. The authorization callback then runs with the same record.
        /// </summary>
        private HttpClient CarregarHttpClient(int filial)
        {
            var integracao = _integracaoRepository.CarregarIntegracao<T>(_tipoIntegracao, filial, _versao);
            var httpClient = new HttpClient();
            httpClient.BaseAddress = new Uri(integracao.BaseUrl);
            _authorization?.Invoke(httpClient, integracao);
            return httpClient;
        }
    }
}
