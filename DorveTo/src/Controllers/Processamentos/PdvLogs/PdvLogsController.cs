/*
 * Handles point-of-sale log files in three ways: a GET that returns RecriarArquivo data for a
 * branch and till, a POST that runs a RecriarArquivo query, and a multipart upload that stores a
 * zip in a PdvLogs folder under the log base path. The upload saves the incoming file and renames
 * it to the supplied number. Only then does it call PdvLogsService.AdicionarLogsWS with that
 * number, so the service finds the file in place. The two RecriarArquivo actions turn failures
 * into a null body instead of an error status.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Http;
using System.Net.Http;
using DorveTo.DTO.Processamentos.ProcessamentoRegistros;
using DorveTo.Model.Processamentos;
using System.Web;
using Newtonsoft.Json.Linq;
using EvneNex;
using Newtonsoft.Json;
using DorveTo.Services.Processamentos.PdvLogs;



namespace DorveTo.Controllers.Processamentos.PdvLogs
{
    [RoutePrefix("api/PdvLogs")]
    public class PdvLogsController : ApiController
    {
        [HttpGet]
        public List<RecriarArquivo_Dados> Get(int filial, int caixa)
        {
            // Any exception from RecriarArquivo.Retornar is caught, and the caller receives a null
            // body rather than an error status.
            try
            {
                return RecriarArquivo.Retornar(filial, caixa, 5);
            }
            catch (Exception)
            {
                return null;
            }
        }

        [HttpPost]
        [AcceptVerbs("POST")]
        public Dictionary<string, object> upload([FromBody] RecriarArquivosDto Consulta)
        {

            try
            {
                // A missing body or an empty TipoArquivo returns null without calling
                // RecriarArquivo.
                if (Consulta == null || String.IsNullOrEmpty(Consulta.TipoArquivo)) return null;

                Dictionary<string, object> retornoObj = new Dictionary<string, object>();

                // Consultar fills retornoObj through the ref parameter and reports success; the
                // filled dictionary is returned only when it reports true.
                if (RecriarArquivo.Consultar(Consulta, ref retornoObj))
                {
                    return retornoObj;
                }
                else

                {
                    return null;
                }
            }
            catch (Exception e)
            {
                Util.CriarLog($"Erro:{e.Message} / {e.StackTrace}",
                                 "RecriarArquivoController",
                                 "upload");

                return null;
            }
        }

        [HttpPost]
        [Route("arquivo")]
        public async Task<IHttpActionResult> UploadFileAndNumber()
        {
            try
            {
                if (!Request.Content.IsMimeMultipartContent())
                    return BadRequest("O tipo de conteúdo deve ser multipart/form-data.");

                //Cria Diretorio
                var basePath = System.IO.Path.Combine(Util.BuscarCaminhoLogsBase(), "PdvLogs");

                if (!System.IO.Directory.Exists(basePath))
                {
                    System.IO.Directory.CreateDirectory(basePath);
                }
                
                // The provider writes each file part to basePath under a generated name while the
                // body is read, so the file is already on disk when it is renamed below.
                var provider = new MultipartFormDataStreamProvider(basePath);

                await Request.Content.ReadAsMultipartAsync(provider);

                // The "numero" field names the saved zip and is passed to the service; when it is
                // absent or empty, a 14-digit local timestamp in yyyyMMddHHmmss form is used
                // instead.
                var numero = provider.FormData["numero"];

                //Gera numero caso nao venha
                if (numero == null || numero == "")
                {
                    numero = DateTime.Now.ToString("yyyyMMddHHmmss");
                }

                // Only the first file part is renamed and handed on for processing.
                var file = provider.FileData.FirstOrDefault();

                if (file != null && System.IO.File.Exists(file.LocalFileName))
                {
                    var newFileName = System.IO.Path.Combine(basePath, numero + ".zip");

                    // Rejects a number that would put the zip outside basePath, and deletes the
                    // temporary upload first so it does not stay in the folder.
                    if (!EstaNaPasta(basePath, newFileName))
                    {
                        System.IO.File.Delete(file.LocalFileName);
                        return BadRequest("Número inválido.");
                    }

                    // File.Move does not overwrite, so an earlier zip with the same number is
                    // removed and replaced by the new one.
                    if (System.IO.File.Exists(newFileName))
                    {
                        System.IO.File.Delete(newFileName);
                    }

                    System.IO.File.Move(file.LocalFileName, newFileName);

                }
                else
                {
                    return BadRequest("Nenhum arquivo foi enviado.");
                }

                PdvLogsService svcPdvLog = new PdvLogsService();

                svcPdvLog.AdicionarLogsWS(numero);

                return Ok("Arquivo recebido e renomeado com sucesso.");
            }
            catch (Exception ex)
            {
                return InternalServerError(ex);
            }
        }

        /// <summary>
        /// Example: pasta C:\logs\PdvLogs and caminho C:\logs\PdvLogs\..\x.zip resolve to
        /// C:\logs\PdvLogs and the directory C:\logs, which differ, so the result is false. A plain
        /// number such as 123 gives C:\logs\PdvLogs on both sides and true. Trailing separators are
        /// trimmed from the folder because GetDirectoryName returns none, and the comparison
        /// ignores case.
        /// </summary>
        private static bool EstaNaPasta(string pasta, string caminho)
        {
            var pastaCompleta = Path.GetFullPath(pasta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var diretorio = Path.GetDirectoryName(Path.GetFullPath(caminho));
            return string.Equals(pastaCompleta, diretorio, StringComparison.OrdinalIgnoreCase);
        }
    }
}
