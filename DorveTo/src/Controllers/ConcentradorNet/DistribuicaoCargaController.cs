/*
 * Exposes HTTP endpoints under api/cargacentralizada for load distribution. They list directory
 * configurations and pending loads, and they record the execution, failure or processing outcome
 * of a load. Each action hands a lambda over the IDistribuicaoCargaController service to
 * PrepararResult. PrepararResult checks model binding first, runs the service call only when
 * binding is valid, and maps the outcome to 200, 422 or 400. Services are resolved in the
 * constructor, so each controller instance keeps the same ones for its lifetime.
 */
using System;
using System.Collections.Generic;
using Swashbuckle.Swagger.Annotations;
using System.Net;
using System.Net.Http;
using DorveTo.Model.Responses;
using MideZo.Models.Geral;
using EvneNex.Interface.ConcentradorNet;
using DorveTo.Controllers.Seguranca;
using System.Web.Http;
using EvneNex;
using EvneNex.Interface;

namespace DorveTo.Controllers.ConcentradorNet
{
    [RoutePrefix("api/cargacentralizada")]
    public class DistribuicaoCargaController : LogServidorController
    {
        private readonly IDistribuicaoCargaController _distribuicaoCargaController;
        private readonly IDBHelperController _helperController;
        /// <summary>
        /// Dependencies are pulled from ServiceInjector here rather than received as constructor
        /// parameters, so the controller is created with no arguments.
        /// </summary>
        public DistribuicaoCargaController()
        {
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _distribuicaoCargaController = ServiceInjector.RecuperaServico<IDistribuicaoCargaController>();
        }

        /// <summary>
        /// Lista com as informações dos diretórios para distribuição das cargas.
        /// </summary>
        /// <param name="criterioQuery">Argumentos Wheres da consulta</param>
        /// <returns>Lista com as informações dos diretórios para distribuição das cargas.</returns>
        [HttpGet]
        [Route("ListaDiretoriosCarga/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista com as informações dos diretórios para distribuição das cargas.", typeof(IEnumerable<MCargaCentralizada>))]
        public HttpResponseMessage GetDiretorios(string criterioQuery = null)
        {
            // criterioQuery is forwarded unchanged as the where-criteria text. The lambda defers
            // the call, so PrepararResult can catch business errors thrown by the service.
            return PrepararResult(() => _distribuicaoCargaController.RecuperaConfiguracaoCargas(criterioQuery));
        }

        [HttpGet]
        [Route("ListaCargasPendentes/{empresas}/{tipoCargas}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista com as informações dos diretórios para distribuição das cargas.", typeof(IEnumerable<MCargaCentralizada>))]
        public HttpResponseMessage GetCargasPendentes(string empresas, string tipoCargas = "")
        {
            // empresas and tipoCargas are passed to the service as the raw route strings.
            // tipoCargas falls back to an empty string when it is not bound.
            return PrepararResult(() => _distribuicaoCargaController.RecuperaCargasPendentes(empresas, tipoCargas));
        }


        [HttpPut]
        [Route("RegistrarExecucao/{id}/{status}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza campo status no banco com a operação executada.", typeof(bool))]
        public HttpResponseMessage PostRegistrarExecucao(long id, int status)
        {
            // Despite the Post prefix, this action answers HTTP PUT. The service's bool result
            // becomes the 200 body.
            return PrepararResult(()=> _distribuicaoCargaController.RegistrarExecucao(id, status));
        }

        [HttpPut]
        [Route("RegistrarFalha/{id}/{mensagemErro}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza com status de falha.", typeof(bool))]
        public HttpResponseMessage PostRegistrarFalha(long id, string mensagemErro)
        {
            // mensagemErro is taken from a URL path segment, so the stored message is whatever
            // text the client encoded there.
            return PrepararResult(() => _distribuicaoCargaController.RegistrarFalha(id, mensagemErro));
        }

        [HttpPut]
        [Route("AtualizaProcessamento/{codigoEmpresa}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza o processamento com status ok.", typeof(bool))]
        public HttpResponseMessage PostAtualizaProcessamento(int codigoEmpresa)
        {
            return PrepararResult(() => _distribuicaoCargaController.AtualizaProcessamento(codigoEmpresa));
        }

        /// <summary>
        /// Runs the deferred action only after model binding passed. Invalid route values return
        /// 422 with the ModelState errors, and the service is never called. A normal result is
        /// serialized as the 200 body, and a CalmeNo BusinessException becomes 400 with its
        /// details. Any other exception is not caught here and propagates out of this method.
        /// </summary>
        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {
                if (!ModelState.IsValid)
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));

                return Request.CreateResponse(HttpStatusCode.OK, action());
            }
            catch (CalmeNo.Exceptions.BusinessException ex)
            {
                return Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(ex));
            }
        }
    }
}
