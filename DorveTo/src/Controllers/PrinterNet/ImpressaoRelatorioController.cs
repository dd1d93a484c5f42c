/*
 * Exposes the report print queue over HTTP under api/printernet: listing queued reports and
 * printers, updating printer and print-job status, and deleting queue entries. Each action passes
 * its raw route string straight to a service resolved through ServiceInjector and does no parsing
 * itself. All actions share PrepararResult, which turns the service result into a response: 422
 * with the invalid fields when model binding failed, 200 with the returned value on success, and
 * 400 when the service throws BusinessException. Any other exception type is not caught here.
 */
using MideZo.Models;
using MideZo.Models.Geral;
using CalmeNo.Exceptions;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Responses;
using EvneNex;
using EvneNex.PrinterNet.Interface;
using Swashbuckle.Swagger.Annotations;
using GalnoNor.Helpers;


namespace DorveTo.Controllers.PrinterNet
{
    [RoutePrefix("api/printernet")]
    public class ImpressaoRelatorioController : LogServidorController
    {
        private readonly IImpressaoRelatorioController _impressaoController;

        /// <summary>
        /// The service is resolved once, when the controller is constructed, and every action on
        /// this instance uses it.
        /// </summary>
        public ImpressaoRelatorioController() => _impressaoController = ServiceInjector.RecuperaServico<IImpressaoRelatorioController>();

        [HttpGet]
        [Route("ListaImpressao/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Recupera lista com relatorios para impressao", typeof(IEnumerable<MImpressaoRelatorio>))]
        public HttpResponseMessage GetFilaImpresao(string criterioQuery = null) =>
            PrepararResult(() =>
            {
                return _impressaoController.RecuperaFila(criterioQuery);
            });

        [HttpGet]
        [Route("ListaImpressoras/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Recupera a lista de impressoras para impressao dos relatorios.", typeof(IEnumerable<MImpressoraRelatorios>))]
        public HttpResponseMessage GetListaImpressoras(string criterioQuery) =>
         PrepararResult(() =>
         {
             return _impressaoController.RecuperaListaImpressorasRelatorios(criterioQuery);
         });

        [HttpPut]
        [Route("AtualizaImpressoras/{registros}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza o status das (minhas) impressoras.", typeof(bool))]
        public HttpResponseMessage PutStatusImpressora(string registros) =>
            PrepararResult(() =>
            {
                return _impressaoController.AtualizaStatusMinhasImpressoras(registros);
            });

        [HttpDelete]
        [Route("ExcluiImpressao/{idsExclusao}")]
        [SwaggerResponse(HttpStatusCode.OK, "Deleta o registro da fila de impressão.", typeof(bool))]
        public HttpResponseMessage DeleteRegistroImpressao(string idsExclusao) =>
            PrepararResult(() =>
            {
                // idsExclusao reaches the service exactly as it appears in the URL segment.
                return _impressaoController.DeletaRegistros(idsExclusao);
            });

        [HttpPut]
        [Route("AtualizaStatusImpressao/{registros}/{status}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza o status das impressoes.", typeof(bool))]
        public HttpResponseMessage PutStatusImpressao(string registros, string status) =>
            PrepararResult(() =>
            {
                // Both route segments are forwarded unchanged, so any validation of registros or
                // status happens in the service.
                return _impressaoController.AtualizaStatusImpressao(registros, status);
            });

        private HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {
                // When binding failed, the action delegate is never invoked, so the service is not
                // called.
                if (ModelState.IsValid == false) return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));

                // The action runs inside the try block, so a BusinessException thrown by the
                // service becomes a 400 response.
                return Request.CreateResponse(HttpStatusCode.OK, action());
            }
            catch (BusinessException e)
            {
                return Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(e));
            }

        }

    }
}
