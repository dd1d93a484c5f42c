/*
 * Accepts a POSTed list of LogErro records and passes it straight to LogErro.LogErroAdd, returning
 * the list that method gives back. Any exception is swallowed without logging, and the action
 * answers null.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;
using EvneNex;

namespace DorveTo.Controllers
{
    public class LogErroController : ApiController
    {
        [HttpPost, AcceptVerbs("POST")]
        public List<LogErro> upload([FromBody]List<LogErro> Arquivo)
        {
            try
            {
                return LogErro.LogErroAdd(Arquivo);
            }
            catch (Exception)
            {
                return null;
            }

        }

        /// <summary>
        /// Every field, data and hora included, is a string, so date and time text are carried
        /// exactly as sent, with no parsing or validation.
        /// </summary>
        public class DadosConsulta
        {
            public string idPDV { get; set; }
            public string numero { get; set; }
            public string descricao { get; set; }
            public string linha { get; set; }
            public string modulo { get; set; }
            public string rotina { get; set; }
            public string usuario { get; set; }
            public string data { get; set; }
            public string hora { get; set; }
            public string nomecomputador { get; set; }
            public string versao { get; set; }
            public string obs { get; set; }
        }
    }
}
