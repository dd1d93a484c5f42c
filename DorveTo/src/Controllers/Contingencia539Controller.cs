/*
 * Serves contingency 539 data by branch and register, wrapping each Contingencia539 model call in
 * a try block. Both Get overloads turn any exception into a null body, so errors reach the caller
 * only as null. upload takes a ConsultasSGController.DadosConsulta body, lets Processar_Consulta
 * fill a dictionary by reference, returns it only on success and logs failures through
 * Util.CriarLog.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model.Processamentos;
using DorveTo.DTO.Processamentos.ProcessamentoRegistros;
using System;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel por fornecer os metodos referentes ao processamento de Contingencia de 539
    /// </summary>
    [RoutePrefix("api/Contingencia539")]
    public class Contingencia539Controller : ApiController
    {
        /// <summary>
        /// /api/processar/Contingencia539/Get?filial=2&amp;caixa=0&amp;dataInicial=2017-06-28&amp;dataFinal=2017-06-28
        /// </summary>
        public List<Contingencia539_Dados> Get(int filial, int caixa, string dataInicial, string dataFinal)
        {
            try
            {
                return Contingencia539.Retornar(filial, caixa, dataInicial, dataFinal);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Selects records by datareg and num_nfce; when tipo is omitted from the query, 1 is
        /// passed on.
        /// </summary>
        public List<Contingencia539_Dados> Get(int filial, int caixa, string datareg, long num_nfce, int tipo = 1)
        {
            try
            {
                return Contingencia539.RetornarRegistro(filial, caixa, datareg, num_nfce, tipo);
            }
            catch (Exception)
            {
                return null;
            }
        }
        /// <summary>
        /// /api/Contingencia539/upload
        /// </summary>
        [HttpPost]
        [AcceptVerbs("POST")]
        public Dictionary<string, object> upload([FromBody] ConsultasSGController.DadosConsulta Consulta)
        {
            try
            {
                // A missing body or empty TipoArquivo returns null before any processing.
                if (Consulta == null || string.IsNullOrEmpty(Consulta.TipoArquivo))
                    return null;

                Dictionary<string, object> Dados = new Dictionary<string, object>();
                if (Contingencia539.Processar_Consulta(Consulta, ref Dados))
                    return Dados;
                else
                    return null;
            }
            catch (Exception ex)
            {
                // Message and stack trace are written together, tagged with the controller and
                // action names, before null is returned.
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "Contingencia539Controller", "upload");
                return null;
            }
        }
    }
}
