/*
 * POST action that passes a DadosTx body to PainelNFCe.ProcessarWSConsulta, which fills a
 * FileParameter list by ref. The list is returned on success. The action answers null when the
 * call returns false or throws, and the exception is not logged.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;
using EvneNex;
using EvneNex.Model;
namespace DorveTo.Controllers
{
    public class PainelController : ApiController
    {
        [HttpPost, AcceptVerbs("POST")]
        public List<FileParameter> upload([FromBody] DadosTx Arquivo)
        {
            try
            {
                PainelNFCe painel = new PainelNFCe();
                List<FileParameter> dados = new List<FileParameter>();

                if (painel.ProcessarWSConsulta(Arquivo, ref dados))
                {
                    return dados;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Rows arrives as one string, and reading it and TipoArquivo is left entirely to
        /// PainelNFCe.
        /// </summary>
        public class DadosTx
        {
            public string TipoArquivo { get; set; }

            public string Rows { get; set; }            
        }
    }
}
