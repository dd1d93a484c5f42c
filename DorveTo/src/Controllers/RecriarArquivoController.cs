/*
 * Serves file recreation data: Get lists RecriarArquivo records for a branch and register, and
 * upload forwards a RecriarArquivosDto to RecriarArquivo.Consultar, which fills a dictionary by
 * reference. Exceptions become a null body; only upload logs them.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model.Processamentos;
using DorveTo.DTO.Processamentos.ProcessamentoRegistros;
using System;
using EvneNex;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel por fornecer os metodos referentes à recriação de arquivos
    /// </summary>
    [RoutePrefix("api/RecriarArquivo")]
    public class RecriarArquivoController : ApiController
    {
        /// <summary>
        /// /api/processar/RecriarArquivo/Get?filial=2&amp;caixa=0
        /// </summary>
        public List<RecriarArquivo_Dados> Get(int filial, int caixa)
        {
            try
            {
                // The third argument is fixed at 3 for every call from this action.
                return RecriarArquivo.Retornar(filial, caixa, 3);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// /api/RecriarArquivo/upload
        /// </summary>
        [HttpPost]
        [AcceptVerbs("POST")]
        public Dictionary<string, object> upload([FromBody] RecriarArquivosDto Consulta)
        {
            try
            {
                // Checked first so Consultar never receives a null body or an empty TipoArquivo.
                if (Consulta == null || string.IsNullOrEmpty(Consulta.TipoArquivo))
                    return null;

                Dictionary<string, object> Dados = new Dictionary<string, object>();
                // Dados is returned only when Consultar reports true; on false, null is sent even
                // if entries were added.
                if (RecriarArquivo.Consultar(Consulta, ref Dados))
                    return Dados;
                else
                    return null;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "RecriarArquivoController", "upload");
                return null;
            }
        }
    }
}
