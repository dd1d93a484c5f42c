/*
 * Exposes helper lookups under api/utilconcentrador. It reads a named parameter for a company and
 * lists the system's companies. Both actions wrap their service call in PrepararResult, which
 * validates model binding before calling the service and maps the outcome to a status code.
 */
using System;
using System.Collections.Generic;
using Swashbuckle.Swagger.Annotations;
using System.Net;
using System.Net.Http;
using DorveTo.Model.Responses;
using EvneNex;
using DorveTo.Controllers.Seguranca;
using System.Web.Http;
using MideZo.Models.Geral;
using EvneNex.Interface;
using EvneNex.ConcentradorNet.Interface;

namespace DorveTo.Controllers.ConcentradorNet
{
    [RoutePrefix("api/utilconcentrador")]
    public class UtilConcentradorController : LogServidorController
    {
        private readonly IDBHelperController _helperController;
        private readonly IUtilConcentradorController _utilConcentradorController;
        public UtilConcentradorController()
        {
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _utilConcentradorController = ServiceInjector.RecuperaServico<IUtilConcentradorController>();
        }

        [HttpGet]
        [Route("RecuperaParametro/{chave}/{codigoEmpresa}")]
        [SwaggerResponse(HttpStatusCode.OK, "Recupera Informação do parâmetro", typeof(IEnumerable<string>))]
        public HttpResponseMessage GetRecuperaParametro(string chave, int codigoEmpresa = -1)
        {
            // The parameter value is requested typed as string. codigoEmpresa is forwarded
            // unchanged, including its -1 default.
            return PrepararResult(() => _helperController.RecuperaParametro<string>(chave, codigoEmpresa));

        }

        [HttpGet]
        [Route("Empresas")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de empresas do sistema", typeof(IEnumerable<List<MEmpresa>>))]
        public HttpResponseMessage GetEmpresas()
        {
            return PrepararResult(() => _utilConcentradorController.RecuperaEmpresas());

        }

        /// <summary>
        /// An invalid ModelState yields 422 without invoking the action. Success yields 200 with
        /// the action's result as the body. A CalmeNo BusinessException yields 400 with its
        /// details, and any other exception propagates to the caller.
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
