using AutoMapper;
using ZenriVan.Enums;
using ZenriVan.Exceptions;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Services.Mercafacil;
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Description;
using Swashbuckle.Swagger.Annotations;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Responses;
using EvneNex;

namespace DorveTo.Controllers.Integracoes.MercaFácil
{
    /// <summary>
    /// Several actions under this prefix share a leading segment and differ only in segment count:
    /// the two Confirmar routes, the two cancelar routes and the two mensagem routes. Adding or
    /// removing a segment on one can make it ambiguous with its twin.
    /// </summary>
    [RoutePrefix("api/Mercafacil/MercaFacilTransacoes")]
    [SwaggerResponse(HttpStatusCode.BadRequest, "Erro de negócio", typeof(BusinessExceptionResponse))]
    [SwaggerResponse((HttpStatusCode)422, "Campo inválido(s)", typeof(CamposInvalidosExceptionResponse))]
    public class MercaFacilTransacoesController : LogServidorController
    {
        private readonly IMapper _mapper;
        private readonly ICupomRepository _cupomRepository;
        /// <summary>
        /// The mapper and repository are used only by EnviarCompra. The transaction actions build a
        /// new service per call from the store code.
        /// </summary>
        public MercaFacilTransacoesController(IMapper mapper, ICupomRepository cupomRepository)
        {
            _mapper = mapper;
            _cupomRepository = cupomRepository;
        }


        /// <summary>
        /// Async counterpart of PrepararResult. The action is awaited inside the try, so faults
        /// from the awaited task reach the same catch blocks. Status mapping: invalid model gives
        /// 422, CamposInvalidosException gives 422, any other BusinessException gives 400, anything
        /// else gives 500, and each carries a body.
        /// </summary>
        private async System.Threading.Tasks.Task<System.Net.Http.HttpResponseMessage> PrepararResultAsync<T>(Func<Task<T>> action)
        {
            Util.CriarLog("Entrou no PreparaResult");
            try
            {
                // Model validation runs before the action, so an invalid body never reaches the
                // service.
                if (!ModelState.IsValid)
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));

                return Request.CreateResponse(HttpStatusCode.OK, await action.Invoke());
            }
            catch (BusinessException bsn)
            {
                Util.CriarLog("BusinessException " + bsn.Message + " StackTrace: " + bsn.StackTrace);

                HttpResponseMessage response = null;
                // Field-level business errors keep 422 here instead of falling through to the
                // generic 400.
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
            catch (Exception ex)
            {
                Util.CriarLog("PreparaResult Exception " + ex.Message + " StackTrace: " + ex.StackTrace);
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(ex));
            }
            finally
            {
                // This runs on every path, including the early 422 return, so each entry line in
                // the log has a matching exit line.
                Util.CriarLog("Saiu do PreparaResult");
            }
        }

        /// <summary>
        /// Synchronous twin of PrepararResultAsync with the same status mapping. Whatever the
        /// action returns is serialized as the 200 body.
        /// </summary>
        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            Util.CriarLog("Entrou no PreparaResult");
            try
            {
                if (!ModelState.IsValid)
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));


                return Request.CreateResponse(HttpStatusCode.OK, action.Invoke());
            }
            catch (BusinessException bsn)
            {
                Util.CriarLog("BusinessException " + bsn.Message + " StackTrace: " + bsn.StackTrace);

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
            catch (Exception ex)
            {
                Util.CriarLog("PreparaResult Exception " + ex.Message + " StackTrace: " + ex.StackTrace);
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(ex));
            }
            finally
            {
                Util.CriarLog("Saiu do PreparaResult");
            }
        }

        /// <param name="cliente">Informações do cliente</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <returns>Rota para iniciar a transação do mercafácil</returns>
        [HttpPost]
        [Route("iniciar/{loja}/{versaoPdv}/{caixa}/{rv}")]
        [SwaggerResponse(HttpStatusCode.OK, "Iniciar Transacao", typeof(MensageriaResponse))]
        public async Task<HttpResponseMessage> Start([FromBody] Cliente cliente, int loja, string versaoPdv, string caixa, string rv)
        {
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).StartTransaction(loja, versaoPdv, cliente, caixa, rv));
        }


        /// <param name="carrinho">Informações do Carrinho</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <returns>Rota para fazer pre-calculo da transação</returns>
        [HttpPost]
        [Route("pre-aplicar/{loja}/{versaoPdv}")]
        [SwaggerResponse(HttpStatusCode.OK, "Pre Aplicar Transacao", typeof(OKResponse))]
        public async Task<HttpResponseMessage> PreApply([FromBody] Carrinho carrinho, int loja, string versaoPdv)
        {
            // The store code goes both to the service constructor and to the method call.
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).PreApplyTransaction(loja, versaoPdv, carrinho));
        }


        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <param name="id">Id da Transação</param>
        /// <returns>Rota para aplicar a transação do mercafacil</returns>
        [HttpPost]
        [Route("aplicar/{loja}/{versaoPdv}/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Aplicar Transacao", typeof(DescontoResponse))]
        public async Task<HttpResponseMessage> Apply(int loja, string versaoPdv, string id)
        {
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).ApplyTransaction(loja, versaoPdv, id));
        }


        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <param name="id">Id da Transação</param>
        /// <param name="cpf">CPF do cliente</param>
        /// <param name="identificar">Passa se o cliente que está fazendo a compra de deve estar identificado ou não</param>
        /// <returns>Rota para confirma a transação do mercafacil</returns>
        [HttpPost]
        [Route("Confirmar/{loja}/{versaoPdv}/{id}/{cpf}/{identificar}")]
        [SwaggerResponse(HttpStatusCode.OK, "Confirmar Transacao", typeof(OKResponse))]
        public async Task<HttpResponseMessage> Confirm(int loja, string versaoPdv, string id, string cpf, bool identificar)
        {
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).ConfirmTransaction(loja, versaoPdv, id, cpf, identificar));
        }


        /// <param name="request">Informações do Cliente</param>
        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <returns>Rota para menssagem, que é utilizdada para pegar url do QrCode caso necessário, porem como está passando no Iniciar, essa rota pode ser deixada de lado</returns>
        [HttpPost]
        [Route("mensagem/{loja}/{versaoPdv}")]
        [SwaggerResponse(HttpStatusCode.OK, "Mensagem Transacao", typeof(MensageriaResponse))]
        public async Task<HttpResponseMessage> MessageLegado([FromBody] MensageriaRequest request, int loja, string versaoPdv)
        {
            // This route has no caixa segment, so it calls the same service method as Message with
            // an empty caixa.
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).MessageTransaction(request, loja, versaoPdv, ""));
        }

        /// <summary>
        /// Here caixa comes before versaoPdv in the path, the reverse of the method signature. The
        /// extra segment is what keeps this route distinct from the one above.
        /// </summary>
        [HttpPost]
        [Route("mensagem/{loja}/{caixa}/{versaoPdv}")]
        [SwaggerResponse(HttpStatusCode.OK, "Mensagem Transacao", typeof(MensageriaResponse))]
        public async Task<HttpResponseMessage> Message([FromBody] MensageriaRequest request, int loja, string versaoPdv, string caixa)
        {
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).MessageTransaction(request, loja, versaoPdv, caixa));
        }


        /// <param name="loja">Código Loja</param>
        /// <param name="versaoPdv">Identificador do pdv que está usando</param>
        /// <param name="id">Id da Transação</param>
        /// <param name="tipoCancelamento">Tipo do cancelamento(1: Cliente, 2: Loja, 3: Software)</param>
        /// <returns>Rota para cancelar a transação do mercafacil</returns>
        [HttpPost]
        [Route("cancelar/{loja}/{versaoPdv}/{id}/{tipoCancelamento}")]
        [SwaggerResponse(HttpStatusCode.OK, "Cancelar Transacao", typeof(OKResponse))]
        public async Task<HttpResponseMessage> Cancel(int loja, string versaoPdv, string id, TipoCancelamento tipoCancelamento)
        {
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).CancelTransaction(loja, versaoPdv, id, tipoCancelamento));
        }

        /// <summary>
        /// Rota para Inserir Cupom Sincrono
        /// </summary>
        /// <param name="cupom">Informações do Cupom</param>
        /// <returns>Rota para enviar compras</returns>
        [HttpPost]
        [Route("sincrono")]
        [SwaggerResponse(HttpStatusCode.OK, "Envio de Cupom Sincrono", typeof(OKResponse))]
        public async Task<HttpResponseMessage> EnviarCompra([FromBody] Cupom cupom)
        {
            // The store code is read from the body. If the body is missing, cupom is null and the
            // dereference throws inside the lambda, so the caller gets a 500 rather than an
            // unhandled error.
            return await PrepararResultAsync(() => new MercaFacilCargasCuponsService(cupom.Loja, _mapper, _cupomRepository).EnviarCupomSincrono(cupom));
        }

        /// <summary>
        /// Confirmar Transação Já realizada
        /// </summary>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">Id da Transação</param>
        /// <param name="cpf">CPF do cliente</param>
        /// <param name="identificar">Passa se o cliente que está fazendo a compra de deve estar identificado ou não</param>
        /// <param name="rv">Número do RV</param>
        /// <param name="caixa">Número do Caixa</param>
        /// <returns>Rota para confirma a transação do mercafacil</returns>
        [HttpPost]
        [Route("Confirmar/{loja}/{id}/{cpf}/{identificar}/{rv}/{caixa}")]
        [SwaggerResponse(HttpStatusCode.OK, "Confirmar Transacao Realizada", typeof(OKResponse))]
        public async Task<HttpResponseMessage> ConfirmarTransacaoFinalizada(int loja, string id, string cpf, bool identificar, string rv, string caixa)
        {
            // Six-segment Confirmar route. The five-segment one above takes versaoPdv, and segment
            // count is the only thing separating the two.
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).ConfirmTransactionFinished(loja, id, cpf, identificar, rv, caixa));
        }

        /// <summary>
        /// Confirmar Cancelamento da Transação Já realizada
        /// </summary>
        /// <param name="loja">Código Loja</param>
        /// <param name="id">Id da Transação</param>
        /// <param name="tipoCancelamento">Tipo do cancelamento(1: Cliente, 2: Loja, 3: Software)</param>
        /// <returns>Rota para confirma a transação do mercafacil</returns>
        [HttpPost]
        [Route("cancelar/{loja}/{id}/{tipoCancelamento}")]
        [SwaggerResponse(HttpStatusCode.OK, "Confirmar Cancelamento Transacao Realizado", typeof(OKResponse))]
        public async Task<HttpResponseMessage> ConfirmaCancelamentoTransacao(int loja, string id, TipoCancelamento tipoCancelamento)
        {
            // Three-segment cancelar route, kept apart from the four-segment one that carries
            // versaoPdv.
            return await PrepararResultAsync(() => new MercaFacilTransacoesService(loja).ConfirmTransactionCancelled(loja, id, tipoCancelamento));
        }
    }
}
