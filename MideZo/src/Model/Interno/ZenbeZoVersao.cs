/*
 * Downloads a POS update package into memory and stores it as a single blob row.
 * DownloadArquivoAtualizacao tries WebClient first and falls back to HttpWebRequest only on a
 * WebException; any other error propagates. Gravar must run after a successful download, because
 * it reads ArquivoAtualizacao and its Length.
 */
using MideZo.Core.Model.Health;
using MideZo.Model.AtualizacaoAutomatica;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Renci.SshNet;
using System;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using System.IO;
using System.Net;
using System.Reflection;
using EvneNex.Data;
using EvneNex.DB;
using static EvneNex.Repositorio;
using static EvneNex.Data.Map;

namespace MideZo.Model.Interno
{
    /// <summary>
    /// Holds one POS update package. Gravar clears versao_zenbezo first, so the table only keeps
    /// the latest package.
    /// </summary>
    public class ZenbeZoVersao : BaseModel
    {

        #region propriedades

        public byte[] ArquivoAtualizacao { get; set; }
        public VersaoApp Versao { get; set; }

        #endregion propriedades
       

        /// <summary>
        /// Only the version is taken from the request; the package bytes come later from
        /// DownloadArquivoAtualizacao.
        /// </summary>
        public ZenbeZoVersao(AtualizacaoRequest atualizacaoRequest)
        {
            NomeTabela = "versao_zenbezo";
            Versao = atualizacaoRequest.AssemblyVersion;           
        }

        public void DownloadArquivoAtualizacao(string downloadPath)
        {
            try
            {
                DownloadArquivoAtualizacao_Metodo1(downloadPath);
            }
            catch (WebException)
            {
                DownloadArquivoAtualizacao_Metodo2(downloadPath);
            }
            catch (Exception)
            {

                throw;
            }
        }

        public void Gravar()
        {
            // Outside LinearCloud, the server-wide MySQL max_allowed_packet is raised to
            // 1024*1024*1024 = 1,073,741,824 bytes so the whole package fits in one insert.
            if (Ini.LinearCloud == false)
                ExecutaQuery("SET GLOBAL max_allowed_packet=1024*1024*1024;");

            using (var conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                // The delete and the insert run on the same connection object, which is passed to
                // both calls.
                ExecutaQuery("delete from " + NomeTabela, conexao);

                Map map = new Map();
                map.Add("id", 0, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
                map.Add("arquivo", ArquivoAtualizacao, TipoDadoX.blobArrayBytes_, TipoKeyX.isNormal);
                // arquivo_tamanho stores the byte count alongside the blob; for example, a
                // 52,428,800-byte package stores 52428800.
                map.Add("arquivo_tamanho", ArquivoAtualizacao.Length, TipoDadoX.int_, TipoKeyX.isNormal);
                map.Salvar(NomeTabela, null, null, conexao);
            }
        }

        private void DownloadArquivoAtualizacao_Metodo1(string downloadPath)
        {
            try
            {
                WebClient client = new WebClient();
                ArquivoAtualizacao = client.DownloadData(new Uri(downloadPath));
            }
            catch (Exception)
            {
                throw;
            }
        }
        private void DownloadArquivoAtualizacao_Metodo2(string url)
        {
            var req = (HttpWebRequest)WebRequest.Create(url);

            // Blocking on Result means a failed request surfaces wrapped in an AggregateException
            // rather than as a WebException.
            using (var httpResponse = (HttpWebResponse) req.GetResponseAsync().Result)
            {
                Stream stream = httpResponse.GetResponseStream();
                using (var memoria = new MemoryStream())
                {
                    stream.CopyTo(memoria);
                    // The whole response is buffered in memory before it is assigned, as in the
                    // WebClient path.
                    this.ArquivoAtualizacao = memoria.ToArray();
                }
            }
        }
        private static readonly string nomeArquivo = "UPTPDV_Completo.exe";
    }
}
