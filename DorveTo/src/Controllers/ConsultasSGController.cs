/*
 * Exposes a POST action that hands the request body to ConsultasSG.ProcessarConsultaSG, which
 * fills a dictionary passed by ref. The filled dictionary is returned when that call reports
 * success, and null when it reports failure. Exceptions are logged through Util.CriarLog with
 * message and stack trace and also yield null. A client therefore sees the same null body for a
 * rejected query and for a failure.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;
using EvneNex;

namespace DorveTo.Controllers
{
    public class ConsultasSGController : ApiController
    {
        [HttpPost, AcceptVerbs("POST")]
        public Dictionary<string, object> upload([FromBody]DadosConsulta Arquivo)
        {
            try
            {
                var cls = new ConsultasSG();

                // A fresh empty dictionary is made for each request, so results never carry over
                // between calls.
                Dictionary<string, object> dados = new Dictionary<string, object>();
                if (cls.ProcessarConsultaSG(Arquivo, ref dados))
                {
                    return dados;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog(ex.Message + " / Linha: " + ex.StackTrace, "ConsultaSGController", "Upload", false, true);

                return null;
            }

        }

        /// <summary>
        /// Request body bound from JSON. ParametroConsulta is typed object, so its shape is
        /// whatever the client sends, and reading it is left to ConsultasSG.
        /// </summary>
        public class DadosConsulta
        {
            public string Caixa { get; set; }
            public string Loja { get; set; }
          
            public string TipoArquivo { get; set; }

            public string IpCaixa { get; set; }

            public object ParametroConsulta { get; set; }

            public string Atualizar_Serial_HD { get; set; }
            public bool SerieCaixa { get; set; }
            public string dataInicio { get; set; }
            public string dataFim { get; set; }
            public string versaoDriveDll { get; set; }
            public string dataVersaoDriveDll { get; set; }
            public string dataContigenciaAuto { get; set; }
        }
    }
}
