using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using Linear.Tests.DorveToNFCe;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToArquivos
{
    /// <summary>Files the PDVs send through the running host: api/TranspFileAsJSon.</summary>
    public class UploadTests : IDisposable
    {
        internal const int Loja96 = 961;
        internal const string Cnpj96 = "96960001000196";

        public void Dispose() => File.Delete(EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "\\file" + Cnpj96.Substring(0, 8) + ".pfx");

        internal static string Post(int porta, string rota, JObject corpo)
        {
            using (var http = new HttpClient())
                return http.PostAsync($"http://127.0.0.1:{porta}/{rota}", new StringContent(corpo.ToString(), Encoding.UTF8, "application/json"))
                           .Result.Content.ReadAsStringAsync().Result;
        }

        /// <summary>Waits up to 20 s for the background processing to leave count at 1.</summary>
        internal static long Aguarda(Func<long> contagem)
        {
            var relogio = Stopwatch.StartNew();
            long achados = 0;
            while (achados == 0 && relogio.Elapsed < TimeSpan.FromSeconds(20))
            {
                Thread.Sleep(200);
                try { achados = contagem(); }
                catch (Exception) { }
            }
            return achados;
        }

        [Fact]
        public void TranspFileAsJSon_NotaEmContingencia_GravaOArquivoDoMesComOStatusDoPdv()
        {
            string chave = Chave(new Random().Next(100000, 999999), Cnpj96);
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            SemearLoja(null, Loja96, Cnpj96);
            int porta = PortaLivre();
            using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
            {
                string resposta = Post(porta, "api/TranspFileAsJSon", new JObject
                {
                    ["NomeArq"] = "NFe" + chave + "-nfe.xml", ["Caixa"] = "1", ["Loja"] = Loja96.ToString(), ["TipoArquivo"] = "XML_CONT",
                    ["Conteudo"] = NFCe(chave), ["DataXml"] = DateTime.Now.ToString("yyyy-MM-dd"), ["cStat"] = "9001", ["xMotivo"] = "Contingencia - Sem conexao",
                    ["DataMov"] = DateTime.Now.ToString("yyyy-MM-dd")
                });

                Assert.Equal("\"OK\"", resposta);
                // The file is processed on the thread pool after the answer.
                Assert.Equal(1, Aguarda(() => Conta("select count(*) from " + tabela + " where chavenfe = @c and loja = @l and caixa = 1 and tipo_arq = 2 and wscstat = 9001", ("@c", chave), ("@l", Loja96))));
                // The receipt goes to the store's log table on a thread of its own; a contingency has no
                // item rows yet, so that thread's last step parks the XML for reprocessing. Waiting for
                // it leaves no work running when the test ends.
                string parado = EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento\\LJ961\\NFe" + chave + "-ContOff.xml.001";
                Aguarda(() => File.Exists(parado) ? 1 : 0);
                File.Delete(parado);
                File.Delete(EvneNex.Util.GetPathPastaCONT() + "\\LJ961\\NFe" + chave + "-nfe.xml.001");
                Assert.Equal(1, Conta("select count(*) from log961cfe" + DateTime.Now.ToString("yyMM") + " where chv_cfe = @c and cod_sit = '09' and caixa = '001'", ("@c", chave)));
            }
        }

        [Fact]
        public void TranspFileAsJSon_NotaQueNaoPodeSerGravada_RespondeErroParaOPdvReenviar()
        {
            string chave = Chave(new Random().Next(100000, 999999), Cnpj96);
            SemearLoja(null, Loja96, Cnpj96);
            // a folder already has the file's name, so the file cannot be written
            string destino = EvneNex.Util.GetPathPastaCONT() + "\\LJ961\\NFe" + chave + "-nfe.xml.001";
            Directory.CreateDirectory(destino);
            try
            {
                string resposta = new DorveTo.Controllers.TranspFileAsJSonController().Upload(new DorveTo.Controllers.TranspFileAsJSonController.DadosArquivo
                { NomeArq = "NFe" + chave + "-nfe.xml", Caixa = "1", Loja = Loja96.ToString(), TipoArquivo = "XML_CONT", Conteudo = NFCe(chave) });

                Assert.Equal("ERRO", resposta);
            }
            finally
            {
                Directory.Delete(destino);
            }
        }

        [Fact]
        public void Pendente_DeCancelamento_MarcaANotaDoMesComoCancelada()
        {
            string chave = Chave(new Random().Next(100000, 999999), Cnpj96);
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Executa("insert into " + tabela + " (loja, caixa, chavenfe, tipo_arq, status_arq) values (@l, 1, @c, 1, 1)", ("@l", Loja96), ("@c", chave));
            try
            {
                new DorveTo.Model.Transportador().Processar_Pendente(new DorveTo.Controllers.TranspFileAsJSonController.DadosArquivo
                { NomeArq = "NFe" + chave + "-CANC-Pendente.xml", Caixa = "1", Loja = Loja96.ToString(), TipoArquivo = "XML_PEND", Conteudo = NFCe(chave) });

                Assert.Equal(1, Conta("select count(*) from " + tabela + " where chavenfe = @c and tipo_arq = 2 and status_arq = 2", ("@c", chave)));
            }
            finally
            {
                Executa("delete from " + tabela + " where chavenfe = @c", ("@c", chave));
            }
        }
    }
}
