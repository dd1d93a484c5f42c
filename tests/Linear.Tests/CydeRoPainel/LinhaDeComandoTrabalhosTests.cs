using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using EvneNex.Entities.Vendas;
using Linear.Tests.LinearMonitorUITests;
using Xunit;

namespace Linear.Tests.CydeRoPainel
{
    /// <summary>
    /// The switches of CydeRo.exe that run a job for store 957 and report it in a message box:
    /// each runs as its own process against the API stand-in until its request (or file) is seen;
    /// the message box it then waits on belongs to that process, which is ended.
    /// </summary>
    public partial class MonitorTests
    {
        private static readonly DateTime DiaDaChave = new DateTime(2025, 8, 10);

        private static void ExecutaAte(string argumento, Func<bool> feito)
        {
            using (Process processo = PainelTests.ExecutaChave(argumento))
                try
                {
                    Espera(() => feito() || processo.HasExited, 60);
                    Assert.True(feito(), processo.HasExited ? "saiu com " + processo.ExitCode : "não terminou");
                }
                finally
                {
                    if (!processo.HasExited)
                        processo.Kill();
                    processo.WaitForExit();
                }
        }

        /// <summary>Store 957's NFC-e numero (caixa 1, serie 1) with the given status, alone in its month table.</summary>
        private static void NotaDaChave(long numero, int status, int cStat = 100)
        {
            Apoio.Inicia();
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(DiaDaChave);
            Apoio.Executa($"delete from {tabela} where loja = 957");
            new wsLinear_arqs
            {
                NomeTabela = tabela, data = "2025-08-10", datamov = "2025-08-10", hora = "10:00:00", NomeArq = "NFCe" + ChaveDaLoja(957, numero),
                loja = 957, caixa = 1, serie = 1, num_nfce = numero, rv = numero, tipo_arq = 1, status_arq = status, WsCstat = cStat, ChaveNFe = ChaveDaLoja(957, numero)
            }.Gravar();
        }

        [Theory]
        [InlineData("--painelnfce-processarcontingencias", 9, 0, "XML_RECRIAR")]
        [InlineData("--painelnfce-processarrejeicoes", 5, 225, "XML_RECRIAR")]
        [InlineData("--painelnfce-processarpendentes", 3, 0, "XML_PEND_CHAVE")]
        public void ChaveProcessar_PedeAoServicoAsNFCeDoStatus(string chave, int status, int cStat, string tipo)
        {
            NotaDaChave(300 + status, status, cStat);
            using (var api = new ApiLocal((caminho, corpo) => "null"))
            {
                ExecutaAte(chave + "|2025-08-01|957", () => api.Pedido(ChaveDaLoja(957, 300 + status)) != null);
                string pedido = api.Pedido(ChaveDaLoja(957, 300 + status));
                Assert.StartsWith("/api/WsNFCe/upload ", pedido);
                Assert.Contains($"\"TipoArquivo\":\"{tipo}\"", pedido);
                Assert.Contains($"\"NumINI\":\"{300 + status}\"", pedido);
            }
        }

        [Fact]
        public void ChaveProcessarPendentesGed_PedeAoServicoOProcessamentoDoDia()
        {
            Apoio.Inicia();
            using (var api = new ApiLocal((caminho, corpo) => "null"))
            {
                ExecutaAte("--painelnfce-processarpendentesged|2025-08-10|957|x", () => api.Pedido("XML_PROCESSAR_PEND_GED") != null);
                Assert.Contains("\"strData\":\"2025-08-10\"", api.Pedido("XML_PROCESSAR_PEND_GED"));
            }
        }

        [Fact]
        public void ChaveProcessarTodasInutilizacoes_PedeAInutilizacaoDosSaltosDoMes()
        {
            Apoio.Inicia();
            PainelTests.SemeiaSaltoDeAgosto(957);
            string resposta = "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000957\"}}}";
            using (var api = new ApiLocal((caminho, corpo) => resposta))
            {
                ExecutaAte("--painelnfce-processartodasinutilizacoes|2025-08-01|957", () => api.Pedido("/WsNFCe/Inutilizar") != null);
                string pedido = api.Pedido("/WsNFCe/Inutilizar");
                Assert.Contains("\"Loja\":957", pedido);
                Assert.Contains("\"NumINI\":3", pedido);
                Assert.Contains("\"NumFIM\":4", pedido);
            }
        }

        [Fact]
        public void ChaveExportarXmls_GravaNaPastaOXmlQueOServicoDevolve()
        {
            NotaDaChave(311, 1);
            string pasta = Path.Combine(Path.GetTempPath(), "cydero_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            string arquivo = Path.Combine(pasta, "NFe" + ChaveDaLoja(957, 311) + "-procNFe.xml");
            string xml = "<nfeProc><chNFe>" + ChaveDaLoja(957, 311) + "</chNFe></nfeProc>";
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => corpo.Contains("WSCONS_EXPORTNFCE") ? Newtonsoft.Json.JsonConvert.SerializeObject(new[] {
                           new { File = xml, FileName = "NFe" + ChaveDaLoja(957, 311) + "-procNFe.xml.001", ContentType = "application/text" } }) : "null"))
                    ExecutaAte($"--painelnfce-exportarxmls|2025-08-01|2025-08-31|957|{pasta}|false", () => File.Exists(arquivo) && File.ReadAllText(arquivo).Trim() == xml);
            }
            finally
            {
                Directory.Delete(pasta, true);
            }
        }
    
        [Fact]
        public void ChaveExternoInutilizacao_PedeAInutilizacaoDaFaixaDaTabela()
        {
            // Caixa 1 of store 957 active, its log of this month sold up to 20: the range 3..4 may be voided.
            Apoio.Inicia();
            string log = $"log957cfe{DateTime.Now:yyMM}";
            Apoio.Executa("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (957, 1, 3, 0)");
            Apoio.Executa("replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa) values (1, 957, now(), '127.0.0.9')");
            Apoio.Executa($"create table if not exists {log} (caixa varchar(3), num_cfe int, serie int)");
            Apoio.Executa($"insert into {log} values ('001', 20, 1)");
            Apoio.Executa("create table if not exists cydero_externa957 (filial int, serie int, caixa int, numini int, numfim int, tipo varchar(20))");
            Apoio.Executa("delete from cydero_externa957");
            Apoio.Executa("insert into cydero_externa957 values (957, 1, 1, 3, 4, 'INUTILIZAR')");
            string resposta = "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000957\"}}}";
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => resposta))
                {
                    ExecutaAte("--externoinutilizacao|cydero_externa957", () => api.Pedido("/WsNFCe/Inutilizar") != null);
                    string pedido = api.Pedido("/WsNFCe/Inutilizar");
                    Assert.Contains("\"Loja\":957", pedido);
                    Assert.Contains("\"NumINI\":3", pedido);
                    Assert.Contains("\"NumFIM\":4", pedido);
                }
            }
            finally
            {
                Apoio.Executa($"drop table if exists {log}");
                Apoio.Executa("drop table if exists cydero_externa957");
                Apoio.Executa("delete from wslinear_cxlive where loja = 957");
                Apoio.Executa("delete from cadecf where filial = 957");
            }
        }

        [Fact]
        public void ChaveExternoExportaXml_GravaOXmlDeCadaLinhaDaTabelaEApagaATabela()
        {
            Apoio.Inicia();
            Apoio.Executa("create table if not exists cydero_exporta957 (expid int, expdata varchar(10), expchave varchar(44), expcaixa int, exptipo int, exptipoarq int, " +
                          "expprotocolo varchar(20), expprotocoloaut varchar(20), expfilial int, expserie int, expnfceinicial int, expnrv int, expcstat int, expmodelo int)");
            Apoio.Executa("delete from cydero_exporta957");
            Apoio.Executa("insert into cydero_exporta957 values (957321, '2025-08-10', @c, 1, 1, 1, '', '', 957, 1, 321, 321, 100, 65)", ("@c", ChaveDaLoja(957, 321)));
            string pasta = Path.Combine(Path.GetTempPath(), "cydero_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            string arquivo = Path.Combine(pasta, "NFe" + ChaveDaLoja(957, 321) + "-procNFe.xml.001");
            string xml = "<nfeProc><chNFe>" + ChaveDaLoja(957, 321) + "</chNFe></nfeProc>";
            try
            {
                using (var api = new ApiLocal((caminho, corpo) => corpo.Contains("WSCONS_EXPORTNFCE") ? Newtonsoft.Json.JsonConvert.SerializeObject(new[] {
                           new { File = xml, FileName = "NFe" + ChaveDaLoja(957, 321) + "-procNFe.xml.001", ContentType = "application/text" } }) : "null"))
                    ExecutaAte($"--externoexportaxml|cydero_exporta957|{pasta}|s", () => File.Exists(arquivo) && !EvneNex.Model.BaseModel.TabelaExiste("cydero_exporta957"));
                Assert.Equal(xml, File.ReadAllText(arquivo).Trim());
            }
            finally
            {
                Directory.Delete(pasta, true);
                Apoio.Executa("drop table if exists cydero_exporta957");
            }
        }
}
}
