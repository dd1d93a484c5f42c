/*
 * Base class for services that POST JSON to the MERCAFACIL integration. The constructor loads the
 * branch's integration settings and builds an HttpClient from their base URL with a 15-second
 * timeout. ExecutePost serializes the body, adds a bearer token and PDV headers, and returns the
 * deserialized response enriched with the raw request, the raw response and the status. A 401
 * raises CredenciaisInvalidasException from TrataErro, and any other failure raises
 * HttpPostException carrying the endpoint, request and response. The transaction logger's file
 * path is set only when it is still empty.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Models;
using ZenriVan.Models.Mercafacil;
using RenveLio.Logging;
using Newtonsoft.Json;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;
using EvneNex;

namespace ZenriVan.Services.Mercafacil
{
    public abstract class BaseMercaFacilService
    {
        private readonly HttpClient _httpClient;
        private readonly Integracao<IntegracaoTokenCredentials> _integracao;

        protected BaseMercaFacilService(int filial)
        {
            if (_integracao == null)
            {
                // Each service instance gets its own Integracao for the branch, with version
                // "2.2", and its own HttpClient.
                _integracao = new Integracao<IntegracaoTokenCredentials>(TipoIntegracao.MERCAFACIL, filial, "2.2");
            }
            _httpClient = new HttpClient();
            _httpClient.BaseAddress = new Uri(_integracao.BaseUrl);
            _httpClient.Timeout = TimeSpan.FromSeconds(15);

            if (string.IsNullOrEmpty(Logger<MercafacilTransacoesDatabaseLogger>.CAMINHO_ARQUIVO))
                Logger<MercafacilTransacoesDatabaseLogger>.CAMINHO_ARQUIVO = Util.BuscarCaminhoLogsBase();
        }

        protected async Task<T> ExecutePost<T>(object requestBody, string endPoint, string transactionId, string versaoPdv, string caixa, bool runAsync = false) where T : GenericResponse
        {
            var requestBodyJson = JsonConvert.SerializeObject(requestBody);
            var content = new StringContent(requestBodyJson, Encoding.UTF8, "application/json");
            // The token is read from the credentials on every call and stored in the client's
            // default headers, so it also applies to any later request made through this client.
            _httpClient.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", _integracao.Credentials.Token);


            // The short overload passes an empty version, so the pdv-version header is left out
            // there.
            if (!string.IsNullOrEmpty(versaoPdv))
                content.Headers.Add("pdv-version", versaoPdv);

            content.Headers.Add("erp", "EXEMPLO ERP");
            //terminal
            content.Headers.Add("pdv-code", caixa);

            HttpResponseMessage response;
            var json = "";

            // The default, and the only path the short overload takes, blocks on .Result.
            // Transport errors and timeouts therefore arrive wrapped in an AggregateException
            // instead of as the inner exception.
            if (runAsync)
            {
                response = await _httpClient.PostAsync(endPoint, content);
                json = await response.Content.ReadAsStringAsync();
            }
            else
            {
                response = _httpClient.PostAsync(endPoint, content).Result;
                json = response.Content.ReadAsStringAsync().Result;
            }

            // Any 2xx status counts as success. The raw request JSON, the response JSON and the
            // status are copied onto the model so callers can store them in their queues.
            if (response.IsSuccessStatusCode)
            {
                var model = JsonConvert.DeserializeObject<T>(json);
                model.RequestBody = requestBodyJson;
                model.JsonResponse = json;
                model.StatusCode = response.StatusCode;
                return model;
            }

            // TrataErro throws for 401, so the logging and HttpPostException below only run for
            // other non-success statuses.
            TrataErro(response, json, transactionId, endPoint);
            var exception = new HttpPostException(new GenericResponse($"{_httpClient.BaseAddress?.ToString()} -> {endPoint}", requestBodyJson, json, response.StatusCode));
            Logger<MercafacilTransacoesDatabaseLogger>.LogWarning($"Request POST no endpoint {endPoint} não respondeu com sucesso(200) - Recebido status {(int)response.StatusCode}");
            throw exception;

        }

        /// <summary>
        /// Has no transaction id or PDV version, and always uses the blocking path.
        /// </summary>
        protected async Task<T> ExecutePost<T>(object requestBody, string endPoint, string caixa) where T : GenericResponse
        {
            return await ExecutePost<T>(requestBody, endPoint, "", "", caixa);
        }


        /// <summary>
        /// rv is passed to the error log as the transaction identifier. For a 401, the body is read
        /// as an Unauthorized message before the exception is thrown.
        /// </summary>
        private void TrataErro(HttpResponseMessage response, string json, string rv, string endPoint)
        {
            if (response.StatusCode == HttpStatusCode.Unauthorized)
            {
                var unauthorized = JsonConvert.DeserializeObject<Unauthorized>(json);
                var ex = new CredenciaisInvalidasException(TipoIntegracao.MERCAFACIL);

                Logger<MercafacilTransacoesDatabaseLogger>.LogError(ex, $"{unauthorized.Message} Endpoint: {endPoint}", rv, true);
                throw ex;
            }
        }
    }
}
