/*
 * Serves the label print queue under api/etiqueta. It reads the queue and the label catalogue,
 * reports API status, marks queued labels as printed and deletes labels that will not be printed.
 * Every action delegates to the IFilaEtiquetaController service, which is resolved once in the
 * constructor. Each action passes its service call to PrepararResult as a lambda. Marking labels
 * as printed is the only action that reads a request body; the others take all their inputs from
 * the route.
 */
using MideZo.Models.Geral;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using Swashbuckle.Swagger.Annotations;
using System.Net;
using System.Net.Http;
using DorveTo.Model.Responses;
using EvneNex;
using DorveTo.Controllers.Seguranca;
using EvneNex.ConcentradorNet.Interface;
using System.Web.Http;

namespace DorveTo.Controllers.ConcentradorNet
{
    [RoutePrefix("api/etiqueta")]
    public class EtiquetaController : LogServidorController
    {
        private readonly IFilaEtiquetaController _filaEtiquetaController;
        public EtiquetaController()
        {
            _filaEtiquetaController = ServiceInjector.RecuperaServico<IFilaEtiquetaController>();
        }

        /// <summary>
        /// Lista de etiquetas para impressão
        /// </summary>
        /// <param name="criterioQuery">Argumentos Wheres da consulta</param>
        /// <returns>Lista de etiquetas para impressão</returns>
        [HttpGet]
        [Route("Fila/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de etiquetas para impressão", typeof(IEnumerable<MFilaEtiquetas>))]
        public HttpResponseMessage GetFilaImpressao(string criterioQuery = null)
        {
            return PrepararResult(() => _filaEtiquetaController.RecuperaFila(criterioQuery));
        }

        /// <summary>
        /// Lista de Cadastro de etiquetas
        /// </summary>
        /// <returns>Lista de Cadastro de etiquetas</returns>
        [HttpGet]
        [Route("ListaEtiquetas")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de Cadastro de etiquetas", typeof(IEnumerable<List<MEtiquetas>>))]
        public HttpResponseMessage GetEtiquetas()
        {
            return PrepararResult(() => _filaEtiquetaController.RecuperaListaEtiquetas());
        }


        /// <summary>
        /// Recupera o Status da Api
        /// </summary>
        /// <returns>status True or False</returns>
        [HttpGet]
        [Route("StatusApi/{verificaStatusBanco}")]
        [SwaggerResponse(HttpStatusCode.OK, "Recupera o Status da Api", typeof(bool))]
        public HttpResponseMessage RecuperaStatusApi(bool verificaStatusBanco = true)
        {
            // The route flag is forwarded to the service as-is and defaults to true when it is not
            // bound.
            return PrepararResult(() => _filaEtiquetaController.RecuperaStatusApi(verificaStatusBanco));
        }

        /// <summary>
        /// Atualiza campo Impresso
        /// </summary>
        /// <returns>true or false</returns>
        [HttpPost]
        [Route("AtualizaFila")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza campo Impresso", typeof(bool))]
        public HttpResponseMessage PostImpresso()
        {
            // The body is read synchronously by blocking on the async read. It is expected to hold
            // a JSON array of numeric ids.
            var json = Request.Content.ReadAsStringAsync().Result;
            var listaIds = JsonConvert.DeserializeObject<IList<long>>(json);

            // The ids are flattened into one comma-separated string before reaching the service.
            // For example, a body of [12, 40, 7] reaches AtualizaImpresso as "12,40,7".
            return PrepararResult(() => _filaEtiquetaController.AtualizaImpresso(String.Join(",", listaIds)));
        }

        /// <summary>
        /// Exclui etiquetas que não serão mais impressas
        /// </summary>
        /// <returns>true or false</returns>
        [HttpDelete]
        [Route("DeleteRegistros/{ids}")]
        [SwaggerResponse(HttpStatusCode.OK, "Exclui etiquetas que não serão mais impressas", typeof(string))]
        public HttpResponseMessage ExcluirEtiquetas(string ids)
        {
            // ids is forwarded as the raw path text without any parsing here. By contrast, the
            // printed-marking action builds its id string from a JSON body.
            return PrepararResult(() => _filaEtiquetaController.DeleteRegistros(ids));
        }
    }
}
