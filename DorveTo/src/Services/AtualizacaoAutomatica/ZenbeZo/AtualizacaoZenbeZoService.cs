/*
 * Serves update packages for the point-of-sale application. It reads the latest version record or
 * a branch-specific downgrade record and returns the metadata as DTOs or models, or returns the
 * stored file bytes as a download result. Uploads arrive as multipart form data, are parsed into a
 * downgrade DTO and saved through GravarVersaoDowngrade. File contents pass through a uniquely
 * named temporary file in the base directory, which is deleted before the result is built, so only
 * the in-memory copy reaches the response.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Web.Http;
using DorveTo.Interfaces.AtualizacaoAutomatica.ZenbeZo;
using EvneNex;
using EvneNex.Model;
using DorveTo.DTO.AtualizacaoAutomatica.ZenbeZo;
using DorveTo.Entities.AtualizacaoAutomatica.ZenbeZo;
using DorveTo.Model.AtualizacaoAutomatica;
using DorveTo.Model.AtualizacaoAutomatica.ZenbeZo;

namespace DorveTo.Services.AtualizacaoAutomatica.ZenbeZo
{
    public class AtualizacaoZenbeZoService : IAtualizacaoZenbeZoService
    {
        /// <summary>
        /// Converts the version model into the DTO returned by RetornarVersao.
        /// </summary>
        private AtualizacaoZenbeZoMapper _atuPDVMapper = new AtualizacaoZenbeZoMapper();


        public ZenbeZoVersaoDto RetornarVersao()
        {
            // Requests only the version code and file size columns, so the resulting DTO carries
            // no file bytes.
            var modelVersao = ZenbeZoVersao.RetornarUltimaVersao("codigo_versao, arquivo_tamanho");

            return _atuPDVMapper.ConverterModelParaDto(modelVersao);
        }

        public ZenbeZoVersaoDowngrade RetornarVersaoDowngrade(int idFilial_, string versao_)
        {
           // Single quotes in the version are doubled so the value stays inside its quoted literal
           // in the filter; a null version becomes an empty literal.
           var modelVersao = ZenbeZoVersaoDowngrade.RetornarUltimaVersaoDonwgrade($"filial = {idFilial_} and versao_atual = '{versao_?.Replace("'", "''")}'", "id, versao_atual, versao_downgrade, datahoralog, filial");

            return modelVersao;
        }

        public IHttpActionResult RetornarVersaoStream(HttpRequestMessage _request)
        {

            ZenbeZoVersao modelVersao = ZenbeZoVersao.RetornarUltimaVersao("*");

            // With no version on record the method returns null instead of an action result.
            if (modelVersao == null)
                return null;

            // The 32-digit GUID prefix keeps concurrent downloads from sharing a file name.
            string path = clsGeralBM.RetornaDiretorioBase() + "\\" + Guid.NewGuid().ToString("N") + "_" + ZenbeZoVersao.nomeArquivo;

            // FileMode.CreateNew throws if the path already exists, so any leftover file is
            // removed first.
            if (System.IO.File.Exists(path))
                System.IO.File.Delete(path);

            FileStream myFile = new FileStream(path, FileMode.CreateNew, FileAccess.ReadWrite);
            // Writes only the first tamanhoArquivo bytes of the stored content; that size must not
            // exceed the array length, or Write throws.
            myFile.Write(modelVersao.ArquivoAtualizacao, 0, (int)modelVersao.tamanhoArquivo);
            myFile.Close();

            byte[] conteudo = System.IO.File.ReadAllBytes(path);
            System.IO.File.Delete(path);
            // The download is served from a memory copy, so the temporary file can be deleted
            // before the response is sent.
            return new arquivoResult(new MemoryStream(conteudo), _request, ZenbeZoVersao.nomeArquivo);
        }




        public IHttpActionResult BaixarVersaoDowngrade(HttpRequestMessage _request, int filial_, string versao_)
        {
            // Looks the record up by target version rather than by current version, and selects
            // only the file column.
            ZenbeZoVersaoDowngrade modelVersao = ZenbeZoVersaoDowngrade.RetornarUltimaVersaoDonwgrade($"filial = {filial_} and versao_downgrade = '{versao_?.Replace("'", "''")}'", "arquivo");

            if (modelVersao == null)
                return null;


            string path = clsGeralBM.RetornaDiretorioBase() + "\\" + Guid.NewGuid().ToString("N") + "_" + ZenbeZoVersao.nomeArquivo;

            if (System.IO.File.Exists(path))
                System.IO.File.Delete(path);

            FileStream myFile = new FileStream(path, FileMode.CreateNew, FileAccess.ReadWrite);
            // Unlike the latest-version download, this writes the whole array, using the array's
            // own length as the size.
            myFile.Write(modelVersao.Arquivo, 0, modelVersao.Arquivo.Length);
            myFile.Close();

            byte[] conteudo = System.IO.File.ReadAllBytes(path);
            System.IO.File.Delete(path);
            return new arquivoResult(new MemoryStream(conteudo), _request, ZenbeZoVersao.nomeArquivo);
        }

      

        public ZenbeZoVersaoDowngrade GravarVersaoDowngrade(ZenbeZoVersaoDowngradeDto pdvDto)
        {
            // The size is taken from the uploaded array, so a DTO without a file throws here.
            var model = new ZenbeZoVersaoDowngrade
            {
                Filial = pdvDto.Filial,
                DataHoraLog = DateTime.Now,
                Arquivo = pdvDto.Arquivo,
                VersaoAtual = pdvDto.VersaoAtual,
                VersaoDowngrade = pdvDto.VersaoDowngrade,
                TamanhoArquivo = pdvDto.Arquivo.Length

            };

            // On success the file bytes are cleared so the returned record carries only metadata;
            // on failure an empty instance signals the error instead of an exception.
            if (model.Gravar())
            {
                model.Arquivo = new byte[0];
                return model;
            }

            else
                return new ZenbeZoVersaoDowngrade();
        }
        public async Task<ZenbeZoVersaoDowngrade> GravarVersao(HttpRequestMessage _request)
        {
            try
            {
                // Requests that are not multipart are logged and answered with an empty record.
                if (!_request.Content.IsMimeMultipartContent())
                {
                    Util.CriarLog("Requisição não é do formato multipart/form-data.", "AtualizacaoPdvController", "GravarVersaoDowngradePdv2");
                    return new ZenbeZoVersaoDowngrade();
                }



                // The provider saves each uploaded file to the base directory; the code below
                // reads the file back from its local path.
                var produtoProvider = new MultipartFormDataStreamProvider(clsGeralBM.RetornaDiretorioBase());
                var formData = await _request.Content.ReadAsMultipartAsync(produtoProvider);

                // Fields are read by position, not by name: first the current version, then the
                // downgrade version, then the branch. Each value is the text after the first '='.
                // For "x=5", IndexOf gives 1 and Substring(2) yields "5"; without an '=', IndexOf
                // is -1 and the whole entry is kept.
                string[] dados = formData.FormData.ToString().Split('&');
                var valores = formData.FileData;

                ZenbeZoVersaoDowngradeDto pdvDto = new ZenbeZoVersaoDowngradeDto
                {
                    VersaoAtual = VersaoApp.Criar(dados[0].Substring(dados[0].IndexOf('=') + 1)),
                    VersaoDowngrade = VersaoApp.Criar(dados[1].Substring(dados[1].IndexOf('=') + 1)),
                    Filial = Convert.ToInt32(dados[2].Substring(dados[2].IndexOf('=') + 1)),
                    Arquivo = Util.ArquivoToBytes(valores[0].LocalFileName)
                };

                // Only the first uploaded file is used; its disk copy is removed once its bytes
                // are in memory.
                if (System.IO.File.Exists(valores[0].LocalFileName))
                    System.IO.File.Delete(valores[0].LocalFileName);

                return GravarVersaoDowngrade(pdvDto);



            }
            catch (Exception e)
            {
                // Any failure, including missing fields or a branch that is not a number, is
                // logged and turned into an empty record.
                Util.CriarLog($"Erro: {e.Message} / {e.StackTrace}", "AtualizacaoPdvController", "GravarVersaoDowngradePdv2");
                return new ZenbeZoVersaoDowngrade();
            }
        }




    }

}
