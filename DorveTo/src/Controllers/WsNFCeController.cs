/*
 * Front for NFC-e web-service requests. upload hands a DadosTX to WsNFCe.ProcessarWSLinear, which
 * fills a string dictionary by ref, and Inutilizar passes an InutilizacaoDto to the static
 * WsNFCe.InutilizarNFCe. Both stamp Monitoramento.DataHoraUltimaNfceProcessada on success. Both
 * return null after logging only the message of any exception.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;
using EvneNex;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;

namespace DorveTo.Controllers
{
    public class WsNFCeController : ApiController
    {
        [HttpPost, AcceptVerbs("POST")]
        public Dictionary<string, string> upload([FromBody]DadosTX Arquivo)
        {
            try
            {
                WsNFCe cls = new WsNFCe();
                Dictionary<string, string> dados = new Dictionary<string, string>();

                // Ret and Objret are passed by ref alongside dados, but only dados is returned, so
                // whatever ProcessarWSLinear writes into them never reaches the client.
                object Ret = new retWsLinear();

                object Objret = null;
                // A null body throws here on TipoArquivo, and the action is logged and answered
                // null before any processing.
                Util.CriarLog("Validação Requisição PDV [" + Arquivo.TipoArquivo + "]...");

                // A false result returns null without a log entry and leaves the monitoring
                // timestamp as it was.
                if (cls.ProcessarWSLinear(Arquivo, ref dados, ref Objret, ref Ret))
                {
                    Util.CriarLog("Retorno requisição = TRUE");
                    Monitoramento.DataHoraUltimaNfceProcessada = DateTime.Now;
                    return dados;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro requisição: " + ex.Message);
                return null;
            }

        }

        [HttpPost]
        [AcceptVerbs("POST")]
        [Route("WsNFCe/Inutilizar")]
        public TopWsResponseDto<retInutNFe> Inutilizar([FromBody] InutilizacaoDto dto)
        {
            try
            {
                // The "Validação" log entry is written only after InutilizarNFCe has already run.
                // A null result is returned as is and leaves the monitoring timestamp unchanged.
                var resultado = WsNFCe.InutilizarNFCe(dto);

                Util.CriarLog("Validação Requisição Inutilização...");

                if (resultado != null)
                {
                    Monitoramento.DataHoraUltimaNfceProcessada = DateTime.Now;
                }

                return resultado;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro requisição Inutilização: " + ex.Message);
                return null;
            }
        }


        /// <summary>
        /// One body type serves every request sent to upload, and ProcessarWSLinear decides which
        /// fields it reads. Numeric fields such as ValidaEmp, RV, iTipoArq and idregistro default
        /// to 0 when they are missing from the JSON.
        /// </summary>
        public class DadosTX
        {
            public string XMLEnvio { get; set; }
            public string Caixa { get; set; }
            public string Loja { get; set; }
            public string XMLTagLinear { get; set; }
            public string TipoArquivo { get; set; }
            public string ChaveNFCe { get; set; }
            public string ProtocoloNFCe { get; set; }
            public string SerieNFCe { get; set; }

            public string Ano { get; set; }

            public string NumINI { get; set; }
            public string NumFIM { get; set; }
            public string MotivoInut { get; set; }
            public string DataMov { get; set; }
            public int ValidaEmp { get; set; }

            public long RV { get; set; }

            public int iTipoArq { get; set; }


            public string strData { get; set; }


            public int CancelSubst { get; set; }

            public string dataxml { get; set; }

            public string Str_xmlProt { get; set; }

            public double idregistro { get; set; }

            public WSFiltros filtros { get; set; }

            public string Filiais { get; set; }

            public int iTipoProc { get; set; }

            public int usuarioCancelamento { get; set; }
            public int motivoCancelamento { get; set; }



            public EvneNex.Entities.Validacoes.Restricoes.Restricoes Restricoes  { get; set; }

        }
    }
}
