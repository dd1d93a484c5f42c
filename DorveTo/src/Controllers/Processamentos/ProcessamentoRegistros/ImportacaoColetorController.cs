/*
 * Receives collector import data by POST and passes it to
 * ImportacaoColetorService.ProcessarImportacaoColetor. A true result returns a new retWsLinear
 * with default values. A false result or any exception returns null, and an exception is first
 * written to the log through Util.CriarLog under the method name "Post".
 */
using System.Net.Http;
using System.Security.AccessControl;
using Newtonsoft.Json;
using System;
using System.Linq.Expressions;
using System.Web;
using System.Web.Http;
using GalnoNor.Helpers;
using DorveTo.Controllers.Processamentos.ProcessamentoRegistros;
using DorveTo.Interfaces.Processamentos.ProcessamentoRegistros;
using DorveTo.Model.Processamentos;
using DorveTo.Services.Processamentos.ProcessarRegistros;
using EvneNex;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using GalnoNor.Models;
using GalnoNor.Services;

namespace DorveTo.Controllers.Processamentos.ProcessamentoRegistros
{
    [RoutePrefix("/api/importacaocoletor")]
    public class ImportacaoColetorController : ApiController
    {
        private readonly IImportacaoColetorService _ImportacaoColetorService;

        /// <summary>
        /// The parameterless constructor creates the concrete service itself, so this controller
        /// does not take the service from dependency injection.
        /// </summary>
        public ImportacaoColetorController() => _ImportacaoColetorService = new ImportacaoColetorService();

        [HttpPost]
        [AcceptVerbs("POST")]
        public retWsLinear inserirdados([FromBody] ImportacaoColetorDto dadosDto)
        {
            try
            {
                // Created before processing and holds only default values; a non-null response is
                // what signals success.
                retWsLinear retorno = new retWsLinear();

                if (_ImportacaoColetorService.ProcessarImportacaoColetor(dadosDto) == true)
                {
                    return retorno;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog($"Erro: {e.Message} / {e.StackTrace}",
                       "ImportacaoColetorController",
                       "Post");

                return null;
            }
        }
    }
}
