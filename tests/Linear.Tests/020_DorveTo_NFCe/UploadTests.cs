using System;
using System.Diagnostics;
using System.Net.Http;
using System.Text;
using System.Threading;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToNFCe
{
    /// <summary>Files the PDVs send through the running host: api/TranspFileAsJSon.</summary>
    public class UploadTests : IDisposable
    {
        public void Dispose() => new WsNFCeTests().Dispose();

        private static string Post(int porta, string rota, JObject corpo)
        {
            using (var http = new HttpClient())
                return http.PostAsync($"http://127.0.0.1:{porta}/{rota}", new StringContent(corpo.ToString(), Encoding.UTF8, "application/json"))
                           .Result.Content.ReadAsStringAsync().Result;
        }

        [Fact]
        public void TranspFileAsJSon_NotaEmContingencia_GravaOArquivoDoMesComOStatusDoPdv()
        {
            string chave = Chave(new Random().Next(100000, 999999));
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            SemearLoja("http://127.0.0.1:9/");
            int porta = PortaLivre();
            using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
            {
                string resposta = Post(porta, "api/TranspFileAsJSon", new JObject
                {
                    ["NomeArq"] = "NFe" + chave + "-nfe.xml", ["Caixa"] = "1", ["Loja"] = Loja.ToString(), ["TipoArquivo"] = "XML_CONT",
                    ["Conteudo"] = NFCe(chave), ["DataXml"] = DateTime.Now.ToString("yyyy-MM-dd"), ["cStat"] = "9001", ["xMotivo"] = "Contingencia - Sem conexao",
                    ["DataMov"] = DateTime.Now.ToString("yyyy-MM-dd")
                });

                Assert.Equal("\"OK\"", resposta);
                // The file is processed on the thread pool after the answer.
                var relogio = Stopwatch.StartNew();
                long achados = 0;
                while (achados == 0 && relogio.Elapsed < TimeSpan.FromSeconds(15))
                {
                    Thread.Sleep(200);
                    try { achados = Conta("select count(*) from " + tabela + " where chavenfe = @c and loja = 93 and caixa = 1 and tipo_arq = 2 and wscstat = 9001", ("@c", chave)); }
                    catch (Exception) { }
                }
                Assert.Equal(1, achados);
            }
        }
    }
}
