/*
 * Sends calls to a REST API rooted at BaseUrl + "pagamentos_iti/v1/clientes/{id_client}", covering
 * the contract, its nested lojas, caixas and pedidos, and the transacoes and liquidacoes
 * resources. The constructor builds one Http helper around a TokenITI and one Integracao for
 * Pagamento.ITI, and every method reuses both. Each method builds a header dictionary from the
 * Dados_Base ApiKey plus a fresh GUID correlation ID, concatenates its endpoint path, and calls
 * Get, Patch, Patch_RestSharp, Post_RestSharp or Delete on the shared helper. Reads and creates
 * deserialize the response text into objRetorno, while updates, deletes and the refund check the
 * status code and store a fixed message instead. Every method returns true when it completes and
 * rethrows any exception unchanged, so callers see failures only as exceptions.
 */
using CalmeNo.Enums;
using CalmeNo.Model.ITI.Autenticacao;
using GalvaLia.Data.Data.DataBasePDV;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;

namespace CalmeNo.Model.ITI
{
    /// <summary>
    /// Holds no per-call state besides the two readonly helpers, so one instance can serve any
    /// number of sequential calls for different Dados_Base values.
    /// </summary>
    public class clsITI
    {
        /// <summary>
        /// Created once in the constructor with a TokenITI; every request in this class goes
        /// through this single instance.
        /// </summary>
        private readonly Http _http;

        /// <summary>
        /// Supplies BaseUrl for every endpoint below; it is read on each call, not copied at
        /// construction.
        /// </summary>
        private readonly Model.Integracao _integracao;

        /// <summary>
        /// RecarregarDados runs only here and nothing else in this class calls it again, so BaseUrl
        /// reflects the data loaded when this instance was built.
        /// </summary>
        public clsITI()
        {
            _http = new Http(new TokenITI());
            _integracao = new Model.Integracao(Pagamento.ITI);
            _integracao.RecarregarDados();
        }

        public bool ITI_Consultar_Contrato(Classes.Dados_Base dados_basicos, ref Object objRetorno)
        {
            try
            {
                // A new dictionary and a new GUID on every call, so each request carries its own
                // correlation ID; the same two headers are built the same way in every method
                // below.
                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                // BaseUrl is joined straight to "pagamentos_iti/...", so it must end with a slash;
                // ids are inserted unescaped, and a null id becomes an empty path segment because
                // string concatenation treats null as "".
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato;

                var retorno = _http.Get(endPoint, headers, true);

                // Uses DBHelper.DeserializeJSon, whereas most later reads call JsonConvert
                // directly and ITI_Pedido_Incluir uses BaseModel.DeserializeJSon, so parsing
                // behaviour can differ between methods.
                objRetorno = DBHelper.DeserializeJSon<Classes.Consulta_Contrato>(retorno);                

                // Reached only when nothing threw; the catch below rethrows with the original
                // stack, so this method never returns false.
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// jsonBody is sent exactly as given, so the caller must supply valid JSON; no objRetorno
        /// is set, and the only outcome is true or an exception.
        /// </summary>
        public bool ITI_Ativar_Contrato(Classes.Dados_Base dados_basicos, String jsonBody)
        {
            try
            {
                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato;

                System.Net.Http.HttpResponseMessage retorno = _http.Patch(endPoint, headers, true, jsonBody);

                // Only 204 No Content counts as success here; a 200 or 201 raises this message
                // even though it is a 2xx status.
                if (retorno.StatusCode != HttpStatusCode.NoContent)
                    throw new Exception("Ocorreu uma falha na ativação do contrato com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool ITI_Incluir_Lojas(Classes.Dados_Base dados_basicos, Classes.Loja dados_loja, ref Object objRetorno)
        {
            try
            {
                // Serialized with default settings, so null properties of Loja go out as JSON
                // nulls, unlike the caixa and pedido bodies below, which drop them.
                String jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(dados_loja);

                var retorno_string = "";

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato + "/lojas";

                // The response body comes back through the ref retorno_string; the returned
                // response object is not kept, so this method checks no status and the outcome
                // rests on the helper and on the parse below.
                _http.Post_RestSharp(endPoint, headers, jsonBody, true, ref retorno_string);

                // The created store is parsed into Dados_Loja, the same type ITI_Consultar_Loja
                // returns.
                objRetorno = DBHelper.DeserializeJSon<Classes.Dados_Loja>(retorno_string);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The store id in the URL is taken from dados_loja.id_loja, the same object that is
        /// serialized as the body, so it must be set before the call.
        /// </summary>
        public bool ITI_Editar_Loja(Classes.Dados_Base dados_base, Classes.Loja dados_loja, ref Object objRetorno)
        {
            try
            {
                String jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(dados_loja);

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + dados_loja.id_loja;

                System.Net.Http.HttpResponseMessage retorno = _http.Patch(endPoint, headers, true, jsonBody);

                // Accepts 204 or 200; any other status, including 201, raises the generic message.
                if (retorno.StatusCode != HttpStatusCode.NoContent && retorno.StatusCode != HttpStatusCode.OK)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                // objRetorno becomes a plain string here, not a Classes type, so callers must
                // check its runtime type.
                objRetorno = "Loja editada com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Unlike the edit method, the store id comes as a separate argument and the body is a
        /// ready-made JSON string passed through unchanged.
        /// </summary>
        public bool ITI_Transferir_Loja(Classes.Dados_Base dados_base, String jsonBody, String id_loja, ref Object objRetorno)
        {
            try
            {
                var retorno_string = "";

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/transferencias";

                // The returned response is kept for the status check; retorno_string receives the
                // body through the ref but is not read afterward.
                System.Net.Http.HttpResponseMessage retorno = _http.Post_RestSharp(endPoint, headers, jsonBody, true, ref retorno_string);

                // Only 201 Created passes; a 200 or 204 from this endpoint raises the exception.
                if (retorno.StatusCode != HttpStatusCode.Created)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Loja transferida com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Delete is called without a body and without the boolean flag the other calls pass.
        /// </summary>
        public bool ITI_Deletar_Loja(Classes.Dados_Base dados_base, String id_loja, ref Object objRetorno)
        {
            try
            {
                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja;

                System.Net.Http.HttpResponseMessage retorno = _http.Delete(endPoint, headers);

                // Only 200 OK passes, so a 204 No Content reply to this delete raises the
                // exception, unlike ITI_Caixa_Deletar, which accepts both.
                if (retorno.StatusCode != HttpStatusCode.OK)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Loja deletada com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Filial selects the URL: the default 0 asks for the store list at ".../lojas", and any
        /// other value becomes a path segment, so Filial 12 gives ".../lojas/12".
        /// </summary>
        public bool ITI_Consultar_Loja(Classes.Dados_Base dados_base, ref Object objRetorno, int Filial = 0)
        {
            try
            {
                var endPoint = "";

                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                if (Filial == 0)
                {
                    endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas";
                }
                else
                {
                    endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + Filial.ToString();
                }


                var retorno = _http.Get(endPoint, headers, true);

                // Both the list URL and the single-store URL are parsed into one Dados_Loja with
                // JsonConvert's default settings, so the list reply has to fit that shape to
                // deserialize.
                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Loja>(retorno);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// id_loja places the new caixa under an existing store; the caixa object itself is the
        /// request body.
        /// </summary>
        public bool ITI_Caixa_Incluir(Classes.Dados_Base dados_basicos, Classes.Caixa caixa, String id_loja, ref Object objRetorno)
        {
            try
            {
                //strings
                var retorno_string = "";

                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore
                };

                // NullValueHandling.Ignore drops every null property, so a Caixa with only some
                // fields set sends just those fields.
                var jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(caixa, settings);

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato + "/lojas/" + id_loja + "/caixas";

                // As in ITI_Incluir_Lojas, the status is not inspected; only the body written into
                // retorno_string is used.
                _http.Post_RestSharp(endPoint, headers, jsonBody, true, ref retorno_string);

                // The created caixa is parsed into Dados_Caixa, the same type ITI_Caixas_Consultar
                // returns for a single id.
                objRetorno = DBHelper.DeserializeJSon<Classes.Dados_Caixa>(retorno_string);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The caixa id in the URL comes from dados_caixa.id_caixa, while the store id comes from
        /// the separate id_loja argument.
        /// </summary>
        public bool ITI_Caixa_Editar(Classes.Dados_Base dados_base, String id_loja, Classes.Caixa dados_caixa, ref Object objRetorno)
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore
                };

                // Nulls are dropped, so properties left null in dados_caixa are omitted from the
                // body instead of being sent as null.
                String jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(dados_caixa, settings);

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + dados_caixa.id_caixa;

                // jsonBody is passed both as the body and as the ref output, so after the call it
                // may hold whatever Patch_RestSharp writes there; it is not read again.
                System.Net.Http.HttpResponseMessage retorno = _http.Patch_RestSharp(endPoint, headers, jsonBody, true, ref jsonBody);

                // Accepts 201 or 204; a 200 OK raises the exception here.
                if (retorno.StatusCode != HttpStatusCode.Created && retorno.StatusCode != HttpStatusCode.NoContent)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                // As with the store methods, success is reported as a fixed string in objRetorno.
                objRetorno = "Caixa editado com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Both ids are plain strings placed straight into the path; an empty id_caixa yields a URL
        /// ending in "/caixas/".
        /// </summary>
        public bool ITI_Caixa_Deletar(Classes.Dados_Base dados_base, String id_loja, String id_caixa, ref Object objRetorno)
        {
            try
            {
                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa;

                System.Net.Http.HttpResponseMessage retorno = _http.Delete(endPoint, headers);

                // Accepts 204 or 200, any other status raises the exception.
                if (retorno.StatusCode != HttpStatusCode.NoContent && retorno.StatusCode != HttpStatusCode.OK)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Caixa deletado com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Note the argument order: id_caixa comes before id_loja, the reverse of
        /// ITI_Caixas_Consultar.
        /// </summary>
        public bool ITI_Caixas_Gerar_QrCode(Classes.Dados_Base dados_basicos, String id_caixa, String id_loja, ref Object objRetorno)
        {

            try
            {
                var retorno_string = "";

                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Error
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa + "/qrcode";

                // The POST carries an empty string body; the reply text arrives through
                // retorno_string.
                _http.Post_RestSharp(endPoint, headers, "", true, ref retorno_string);

                // The non-generic DeserializeObject returns a Newtonsoft JToken tree (a JObject
                // for a JSON object), so callers must navigate it rather than cast to a Classes
                // type.
                objRetorno = JsonConvert.DeserializeObject(retorno_string);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// id_caixa chooses between listing all caixas of the store and fetching one; the default
        /// "" lists them.
        /// </summary>
        public bool ITI_Caixas_Consultar(Classes.Dados_Base dados_base, String id_loja, ref Object objRetorno, String id_caixa = "")
        {

            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas";

                // The test is against "" only, so a null id_caixa still appends "/" and the
                // request goes to ".../caixas/"; id_caixa "7" gives ".../caixas/7".
                if (id_caixa != "")
                    endPoint += ("/" + id_caixa);


                var retorno = _http.Get(endPoint, headers, true);

                // The list reply is parsed untyped into a JToken tree while a single caixa becomes
                // Dados_Caixa, so the runtime type of objRetorno depends on id_caixa.
                if (id_caixa == "")
                    objRetorno = JsonConvert.DeserializeObject(retorno, settings);
                else
                    objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Caixa>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Issues the same GET as ITI_Caixas_Consultar with an id; with the default "" the URL ends
        /// in "/caixas/" and the reply is still parsed as a single Dados_Caixa.
        /// </summary>
        public bool ITI_Caixas_Info_QrCode(Classes.Dados_Base dados_base, String id_loja, ref Object objRetorno, String id_caixa = "")
        {

            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa;

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Caixa>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// id_caixa precedes id_loja in the parameters, while the URL nests the caixa under the
        /// store.
        /// </summary>
        public bool ITI_Pedido_Incluir(Classes.Dados_Base dados_basicos, String id_caixa, String id_loja, Classes.Dados_Pedido pedido, ref Object objRetorno)
        {
            try
            {
                var retorno_string = "";

                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore
                };

                // Nulls are dropped, so only the populated fields of the Dados_Pedido reach the
                // API.
                var jsonBody = Newtonsoft.Json.JsonConvert.SerializeObject(pedido, settings);

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa + "/pedidos";

                _http.Post_RestSharp(endPoint, headers, jsonBody, true, ref retorno_string);

                // The reply is parsed into Ret_Incluir_Pedido, a different type from the
                // Dados_Pedido that was sent, using BaseModel.DeserializeJSon.
                objRetorno = GalvaLia.Data.Model.BaseModel.DeserializeJSon<Classes.Ret_Incluir_Pedido>(retorno_string);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// All three ids go into the path unescaped; the reply is parsed into Dados_Pedido, the
        /// same type ITI_Pedido_Incluir sends.
        /// </summary>
        public bool ITI_Pedido_Consultar(Classes.Dados_Base dados_base, String id_loja, String id_caixa, String id_pedido, ref Object objRetorno)
        {

            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa + "/pedidos/" + id_pedido;

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Pedido>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// jsondata is sent unchanged as the PATCH body; the caller builds the confirmation JSON.
        /// </summary>
        public bool ITI_Pedido_Confirmacao(Classes.Dados_Base dados_base, String id_loja, String id_caixa, String id_pedido, String jsondata, ref Object objRetorno)
        {

            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore
                };


                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa + "/pedidos/" + id_pedido;

                // jsondata doubles as the ref output, so its value after the call may be the
                // helper's output rather than the original body.
                System.Net.Http.HttpResponseMessage retorno = _http.Patch_RestSharp(endPoint, headers, jsondata, true, ref jsondata);

                // Accepts 201 or 204; a 200 OK raises the exception.
                if (retorno.StatusCode != HttpStatusCode.Created && retorno.StatusCode != HttpStatusCode.NoContent)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Pedido Confirmado com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Cancelling an order is a DELETE on the same URL that ITI_Pedido_Consultar reads.
        /// </summary>
        public bool ITI_Pedido_Cancelamento(Classes.Dados_Base dados_base, String id_loja, String id_caixa, String id_pedido, ref Object objRetorno)
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    NullValueHandling = NullValueHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/lojas/" + id_loja + "/caixas/" + id_caixa + "/pedidos/" + id_pedido;

                System.Net.Http.HttpResponseMessage retorno = _http.Delete(endPoint, headers);

                // Accepts 200 or 201; a 204 No Content raises the exception here.
                if (retorno.StatusCode != HttpStatusCode.OK && retorno.StatusCode != HttpStatusCode.Created)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Pedido cancelado com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The refund is addressed by transaction id alone at contract level, with no store or
        /// caixa in the path.
        /// </summary>
        public bool ITI_Transacao_Estorno(Classes.Dados_Base dados_basicos, String id_transacao, ref Object objRetorno)
        {
            try
            {
                var retorno_string = "";

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_basicos.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_basicos.id_client + "/contratos/" + dados_basicos.id_contrato + "/transacoes/" + id_transacao + "/cancelamento";

                // The POST body is an empty string; the reply body lands in retorno_string but is
                // not read.
                System.Net.Http.HttpResponseMessage retorno = _http.Post_RestSharp(endPoint, headers, "", true, ref retorno_string);

                // Only 200 OK passes. The message text is the same one the store and caixa methods
                // use, so callers cannot tell from it which operation failed.
                if (retorno.StatusCode != HttpStatusCode.OK)
                    throw new Exception("Ocorreu uma falha na alteração dos dados da loja com a plataforma ITI.");

                if (!retorno.IsSuccessStatusCode)
                    throw new Exception("Erro: " + retorno.Content.ReadAsStringAsync().Result +
                                        "\nMétodo: " + retorno.RequestMessage.Method +
                                        "\nCódigo Http: " + ((int)retorno.StatusCode).ToString() +
                                        "\nUri: " + retorno.RequestMessage.RequestUri.AbsoluteUri +
                                        "\nData/Hora: " + GalvaLia.Data.FormatDate.FormatarDataService.FormataData(DateTime.Now, GalvaLia.Data.FormatDate.TipoDataFormatar.DataHoraSegundosDateBase));

                objRetorno = "Transação estornada com sucesso.";

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// dataini and datafim are placed directly before the "T..." time suffix, so they must be
        /// date-only strings; a value that already carries a time would produce a malformed
        /// timestamp.
        /// </summary>
        public bool ITI_Transacao_Informacoes(Classes.Dados_Base dados_base, String dataini, String datafim, ref Object objRetorno, String status = "")
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/transacoes";
                // The range covers whole UTC days, from 00:00:00.000 on dataini to 23:59:59.000 on
                // datafim. Passing the same date twice queries exactly one day. Anything after
                // 23:59:59.000, such as 23:59:59.500, falls outside. Because these are UTC days,
                // for a store behind UTC the late local evening of datafim is not included. The
                // values are appended without URL-encoding. An empty status lists every status.
                endPoint += ("?from_data_hora=" + dataini + "T00:00:00.000Z&to_data_hora=" + datafim + "T23:59:59.000Z");
                // IsNullOrEmpty means a null status is skipped as well as an empty one, so both
                // give the unfiltered query.
                if (!String.IsNullOrEmpty(status))
                    endPoint += ("&status=" + status);

                var retorno = _http.Get(endPoint, headers, true);

                // The whole reply is parsed into Dados_Transacoes with unknown JSON members
                // ignored.
                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Transacoes>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool ITI_Transacao_Informacao(Classes.Dados_Base dados_base, String id_transacao, ref Object objRetorno)
        {

            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                // The base path already ends in "/", so an empty id_transacao requests
                // ".../transacoes/" and its reply is still parsed as a single Dados_Transacao.
                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/transacoes/";
                endPoint += id_transacao;

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Transacao>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The path stops at the client, so id_contrato is not used here and the query spans the
        /// whole client rather than one contract.
        /// </summary>
        public bool ITI_Cliente_Liquidacoes(Classes.Dados_Base dados_base, String dataini, String datafim, ref Object objRetorno)
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/liquidacoes";
                // Builds the same whole-day UTC window as ITI_Transacao_Informacoes, with the same
                // date-only requirement on dataini and datafim.
                endPoint += ("?from_data_hora=" + dataini + "T00:00:00.000Z&to_data_hora=" + datafim + "T23:59:59.000Z");

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Liquidacoes>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Same window as ITI_Cliente_Liquidacoes, but scoped to one contract through id_contrato
        /// in the path; both parse into Dados_Liquidacoes.
        /// </summary>
        public bool ITI_Contrato_Liquidacoes(Classes.Dados_Base dados_base, String dataini, String datafim, ref Object objRetorno)
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/liquidacoes";
                endPoint += ("?from_data_hora=" + dataini + "T00:00:00.000Z&to_data_hora=" + datafim + "T23:59:59.000Z");

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Liquidacoes>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fetches one settlement by id; as with transactions, an empty id_liquidacao leaves a
        /// trailing slash and the reply is still parsed as Dados_Liquidacao.
        /// </summary>
        public bool ITI_Contrato_Liquidacao(Classes.Dados_Base dados_base, String id_liquidacao, ref Object objRetorno)
        {
            try
            {
                var settings = new JsonSerializerSettings()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                var headers = new Dictionary<String, Object>();
                headers.Add("x-itau-apikey", dados_base.ApiKey);
                headers.Add("x-itau-correlationID", System.Guid.NewGuid().ToString());

                var endPoint = _integracao.BaseUrl + "pagamentos_iti/v1/clientes/" + dados_base.id_client + "/contratos/" + dados_base.id_contrato + "/liquidacoes/";
                endPoint += id_liquidacao;

                var retorno = _http.Get(endPoint, headers, true);

                objRetorno = JsonConvert.DeserializeObject<Classes.Dados_Liquidacao>(retorno, settings);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
