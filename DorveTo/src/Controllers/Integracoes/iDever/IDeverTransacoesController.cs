using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Requests;
using ZenriVan.Models.iDever.Responses;
using Newtonsoft.Json;
using System;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Swashbuckle.Swagger.Annotations;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.Integracoes.iDever
{
    /// <summary>
    /// Errors on this controller use the same 400/422 shapes as the Mercafacil one. Partner HTTP
    /// failures are the exception: they are passed through as received.
    /// </summary>
    [RoutePrefix("api/idever/ideverTransacoes")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse((HttpStatusCode)422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class IDeverTransacoesController : LogServidorController
    {
        private readonly IIDeverTransacoesService _transacoesService;
        private readonly IExportacaoCupomIdeverService _cupomIdeverService;

        /// <summary>
        /// Services are injected and shared across this instance's actions, rather than created per
        /// call from the store code.
        /// </summary>
        public IDeverTransacoesController(IIDeverTransacoesService transacoesService, IExportacaoCupomIdeverService exportacaoCupomIdever)
        {
            _transacoesService = transacoesService;
            _cupomIdeverService = exportacaoCupomIdever;
        }


        /// <param name="preCadastro">Informações necessárias para realizar o precadastro</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="id">Id da pré transação, para gerar um novo idrequest deixar este parametro em branco</param>
        /// <returns>Rota para realizar o pré cadastro no iDever</returns>
        [HttpPost]
        [Route("precadastro/{loja}/{rv}/{caixa}/{id?}")]
        [SwaggerResponse(HttpStatusCode.OK, "Identificar", typeof(TopResponse<PreCadastroResponse>))]
        public HttpResponseMessage PreCadastro([FromBody]PreCadastroDto preCadastro, int loja, string rv, string caixa, string id = null)
        {
            // id is optional: both the "?" in the route and the null default are needed for the
            // URL without it to bind.
            return PrepararResult(() => _transacoesService.PreCadastro(preCadastro, rv, caixa, loja, id));
        }

        /// <param name="cpf">CPF do cliente</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="id">Id da pré transação, para gerar um novo idrequest deixar este parametro em branco</param>
        /// <returns>Rota para identificar o cliente segundo a API iDever</returns>
        [HttpGet]
        [Route("identificar/{cpf}/{loja}/{rv}/{caixa}/{id?}")]
        [SwaggerResponse(HttpStatusCode.OK, "Identificar", typeof(TopResponse<IdentificacaoData>))]
        public HttpResponseMessage Identificar(string cpf, int loja, string rv, string caixa,  string id = null)
        {
            // Read-only lookup exposed as GET, with the CPF carried in the path.
            return PrepararResult(() => _transacoesService.Identificar(cpf, rv, caixa, loja, id));
        }

        /// <param name="cpf">CPF do cliente</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="id">Id da pré transação</param>
        /// <returns>Rota para criar uma transação offline no iDever</returns>
        [HttpPost]
        [Route("criaroffline/{cpf}/{loja}/{rv}/{caixa}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Transação Offline")]
        public HttpResponseMessage TransacaoOffline(string cpf, int loja, string rv, string caixa, string id)
        {
            return PrepararResult(() => _transacoesService.CriarTransacaoOffline(cpf, rv, caixa, loja, id));
        }

        /// <param name="descontos">Informações dos descontos</param>
        /// <param name="cpf">CPF do cliente</param>
        /// <param name="acao">Passa se deve somente calcular os descontos(C) ou calcular e aplicar (A)</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">Id da pré transação, para gerar um novo idrequest deixar este parametro em branco</param>
        /// <returns>Rota para Calcular ou Aplicar os descontos, segundo a API iDever</returns>
        [HttpPost]
        [Route("descontos/{cpf}/{loja}/{rv}/{caixa}/{acao}/{id?}")]
        [SwaggerResponse(HttpStatusCode.OK, "Processar Descontos", typeof(DescontosResponse))]
        public HttpResponseMessage ProcessarDescontos([FromBody]DescontosDto descontos, string cpf, char acao, string rv, string caixa, int loja, string id = null)
        {
            // acao binds from its path segment as a single char.
            return PrepararResult(() => _transacoesService.ProcessarDescontos(descontos, cpf, acao, rv, caixa, loja, id));
        }

        /// <param name="pagamento">Informações do pagamento do cashback</param>
        /// <param name="cpf">CPF do cliente</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">Id da pré transação</param>
        /// <returns>Rota para realizar o pagamento com creidto de cashack segundo a API iDever</returns>
        [HttpPost]
        [Route("cashback/pagamento/{cpf}/{loja}/{rv}/{caixa}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Pagamento Cashback", typeof(TopResponse<PagamentoCashbackResponse>))]
        public HttpResponseMessage PagamentoCashback([FromBody]PagamentoCashbackDto pagamento, string cpf, string rv, string caixa, int loja, string id)
        {
            return PrepararResult(() => _transacoesService.PagamentoCashback(pagamento, cpf, rv, caixa, loja, id));
        }

        /// <param name="cancelamento">Informações do cancelamento</param>
        /// <param name="cpf">CPF do cliente</param>
        /// <param name="rv">Identificador da rv que está usando</param>
        /// <param name="caixa">Identificador do pdv que está usando</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">Id da pré transação</param>
        /// <returns>Rota para realizar o cancelamente do pagamento com cashback</returns>
        [HttpPost]
        [Route("cashback/cancelar/{cpf}/{loja}/{rv}/{caixa}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Cancelar Cashback", typeof(TopResponse))]
        public HttpResponseMessage CancelarCashback([FromBody]CancelamentoCashbackDto cancelamento, string cpf, string rv, string caixa, int loja, string id)
        {
            return PrepararResult(() => _transacoesService.CancelamentoCashback(cancelamento, cpf, rv, caixa, loja, id));
        }

        /// <param name="cpf">CPF do cliente</param>
        /// <param name="loja">Código Loja</param>
        /// <returns>Rota para consultar o saldo de crédito de cashback de um cliente segundo a API iDever</returns>
        [HttpGet]
        [Route("cashback/saldo/{cpf}/{loja}")]
        [SwaggerResponse(HttpStatusCode.OK, "Consultar Saldo Cashback", typeof(TopResponse<IdentificacaoData>))]
        public HttpResponseMessage ConsultarSaldo(string cpf, int loja)
        {
            return PrepararResult(() => _transacoesService.ConsultarSaldo(cpf, loja));
        }


        /// <summary>
        /// Rota para Inserir Compra
        /// </summary>
        /// <param name="cupom">Informações do Cupom</param>
        /// <returns>Rota para enviar compras</returns>
        [HttpPost]
        [Route("compras")]
        [SwaggerResponse(HttpStatusCode.OK, "Envio de Compras", typeof(TopResponse))]
        public HttpResponseMessage EnviarCompra([FromBody]Cupom cupom)
        {
            return PrepararResult(() => _cupomIdeverService.ProcessarExportacaoManualCupom(cupom, TipoExportacaoDados.Insert).GetAwaiter().GetResult());
        }


        /// <summary>
        /// With no verb attribute and a name that matches no HTTP verb, Web API treats this action
        /// as POST. It runs outside PrepararResult, so there is no ModelState check and exceptions
        /// are not mapped to the 400/422 bodies.
        /// </summary>
        [Route("cancelar/{loja}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Cancelar Transacao", typeof(ZenriVan.Models.Mercafacil.OKResponse))]
        public HttpResponseMessage Cancel(int loja, string id)
        {
            // This route always cancels with type Cliente.
            _transacoesService.CancelarTransaction(loja, id, ZenriVan.Enums.TipoCancelamento.Cliente);

            // 200 with an empty body, returned whatever the service call did, as long as it did
            // not throw.
            return Request.CreateResponse(HttpStatusCode.OK);
        }


        /// <param name="cupom">Informações para conclusão da venda</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">'token' Usado na API do iDever, id da venda</param>
        /// <returns>Rota para enviar a conclusão de venda segundo a API iDever</returns>
        [HttpPost]
        [Route("concluir/{loja}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Envio de Concluisão", typeof(TopResponse))]
        public HttpResponseMessage Concluir([FromBody]ConclusaoVendaDto cupom, int loja, string id)
        {
            return PrepararResult(() => _transacoesService.ProcessarConclusaoVenda(cupom, id, loja));
        }


        #region Privadas

        /// <summary>
        /// Same mapping as the Mercafacil helper, without the log lines and with an extra case for
        /// partner HTTP failures.
        /// </summary>
        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {
                if (!ModelState.IsValid)
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));

                return Request.CreateResponse(HttpStatusCode.OK, action.Invoke());
            }
            catch (BusinessException bsn)
            {
                HttpResponseMessage response = null;
                if (bsn is CamposInvalidosException)
                {
                    response = Request.CreateResponse((HttpStatusCode)422, new BusinessExceptionResponse(bsn));
                }
                else
                {
                    response = Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(bsn));
                }

                return response;
            }
            catch(HttpPostException postEx)
            {
                // The partner's status code and body are forwarded. The body is re-parsed into an
                // object so it is written out as JSON rather than as one quoted string. This catch
                // must stay above the catch-all, or partner failures would become 500.
                return Request.CreateResponse(
                    statusCode: postEx.GenericResponse.StatusCode,
                    value: JsonConvert.DeserializeObject<object>(postEx.GenericResponse.JsonResponse));
            }
            catch (Exception ex)
            {
                // Any other exception becomes a 500 that uses the same body shape as business
                // errors.
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(ex));
            }
        }

        #endregion
    }
}
