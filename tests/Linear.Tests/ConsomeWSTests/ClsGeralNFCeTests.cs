using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.ConsomeWSTests
{
    /// <summary>
    /// The COM jobs of ConsomeWS.clsGeralNFCe as an outside caller runs them: the object is created
    /// by name (in process, or by the example host ConsomeWSHost.exe), the month tables hold the
    /// store's NFC-e (stores 981-987) and the WSLinear address (wslinear_configuracoes) points at a
    /// local listener.
    /// </summary>
    [Collection("EvneNex banco")]
    public class ClsGeralNFCeTests
    {
        private static dynamic CriaNFCe()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            return Microsoft.VisualBasic.Interaction.CreateObject("ConsomeWS.clsGeralNFCe");
        }

        private static string Chave(int loja, long numero) => $"352508000000000001916{loja:00000}{numero:000000000}10000000";

        private static void Nfce(string tabela, int loja, long numero, int status, int cStat = 100, string data = "2025-08-10", int tipoArq = 1, string protocolo = "")
            => Executa($"insert into {tabela} (data, datamov, hora, NomeArq, caixa, rv, num_nfce, serie, loja, tipo_arq, status_arq, chaveNFe, WsCstat, WsNProt_trans) " +
                       "values (@d, @d, '10:00:00', @a, 1, @n, @n, 1, @l, @t, @s, @c, @cs, @p)",
                       ("@d", data), ("@a", "NFCe" + Chave(loja, numero)), ("@n", numero), ("@l", loja), ("@t", tipoArq), ("@s", status),
                       ("@c", Chave(loja, numero)), ("@cs", cStat), ("@p", protocolo));

        private static string Mes(DateTime dia, int loja)
        {
            string tabela = new wsLinear_arqs().CriarTabelaWsLinear(dia);
            Executa($"delete from {tabela} where loja = @l", ("@l", loja));
            return tabela;
        }

        /// <summary>The WSLinear address for the call: the last row of wslinear_configuracoes.</summary>
        private sealed class WsLocal : IDisposable
        {
            public readonly ServidorLocal Servidor;
            public WsLocal(Func<string, string> resposta)
            {
                Servidor = new ServidorLocal(resposta);
                Executa("insert into wslinear_configuracoes (base_url, habilitado, porta_liberada_no_firewall) values (@u, 1, 1)", ("@u", Servidor.BaseUrl));
            }
            public string[] Corpos(string caminho)
            {
                lock (Servidor.Recebidas) return Servidor.Recebidas.Where(r => r.Caminho.EndsWith(caminho)).Select(r => r.Corpo).ToArray();
            }
            public void Dispose()
            {
                Executa("delete from wslinear_configuracoes where base_url = @u", ("@u", Servidor.BaseUrl));
                Servidor.Dispose();
            }
        }

        [Fact]
        public void ProcessarContingenciasRejeicoesEPendentes_PedemAoServicoCadaNFCeDoStatus()
        {
            string tabela = Mes(new DateTime(2025, 8, 1), 981);
            Nfce(tabela, 981, 101, 9, 0);
            Nfce(tabela, 981, 102, 5, 225);
            Nfce(tabela, 981, 103, 3, 0);
            dynamic nfce = CriaNFCe();
            using (var ws = new WsLocal(c => "{}"))
            using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
            {
                nfce.ProcessarContingencias("2025-08-01", 981);
                nfce.ProcessarRejeicoes("2025-08-01", 981);
                nfce.ProcessarPendentes("2025-08-01", 981);

                var pedidos = ws.Corpos("/api/WsNFCe/upload").Where(c => c.Contains("\"Loja\":\"981\"")).ToArray();
                Assert.Equal(3, pedidos.Length);
                Assert.Contains("\"TipoArquivo\":\"XML_RECRIAR\"", pedidos[0]);
                Assert.Contains(Chave(981, 101), pedidos[0]);
                Assert.Contains("\"TipoArquivo\":\"XML_RECRIAR\"", pedidos[1]);
                Assert.Contains(Chave(981, 102), pedidos[1]);
                Assert.Contains("\"TipoArquivo\":\"XML_PEND_CHAVE\"", pedidos[2]);
                Assert.Contains(Chave(981, 103), pedidos[2]);
            }
        }

        [Fact]
        public void ExportarXMLs_GravaNaPastaOXmlQueOServicoDevolve()
        {
            string tabela = Mes(new DateTime(2025, 8, 1), 982);
            Nfce(tabela, 982, 201, 1);
            string pasta = Path.Combine(Path.GetTempPath(), "consomews_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            string xml = "<nfeProc><chNFe>" + Chave(982, 201) + "</chNFe></nfeProc>";
            dynamic nfce = CriaNFCe();
            try
            {
                using (var ws = new WsLocal(c => c.EndsWith("/api/Painel/upload")
                           ? "[{\"File\":\"" + xml + "\",\"FileName\":\"NFe" + Chave(982, 201) + "-procNFe.xml.001\",\"ContentType\":\"application/text\"}]" : "{}"))
                using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
                {
                    nfce.ExportarXMLs("2025-08-01", "2025-08-31", 982, pasta, false);
                    Assert.Contains(ws.Corpos("/api/Painel/upload"), c => c.Contains("WSCONS_EXPORTNFCE") && c.Contains(Chave(982, 201)));
                }
                // Without the till number, the ".001" the service gives is cut from the name.
                Assert.Equal(xml, File.ReadAllText(Path.Combine(pasta, "NFe" + Chave(982, 201) + "-procNFe.xml")).Trim());
            }
            finally
            {
                Directory.Delete(pasta, true);
            }
        }

        [Fact]
        public void AbrirTelaControleGed_MostraAsNFCeDoMesForaDoGed()
        {
            string tabela = Mes(DateTime.Today, 984);
            Nfce(tabela, 984, 401, 1, data: DateTime.Today.ToString("yyyy-MM-dd"));
            dynamic nfce = CriaNFCe();

            Assert.True(nfce.AbrirTelaControleGed());
            Form tela = Application.OpenForms.Cast<Form>().Single(f => f.GetType().Name == "ControleGED");
            try
            {
                Application.DoEvents();
                var grid = tela.Controls.OfType<DataGridView>().Single();
                Assert.Contains(grid.Rows.Cast<DataGridViewRow>(), r => Convert.ToInt32(r.Cells["loja"].Value) == 984 && Convert.ToInt64(r.Cells["num_nfce"].Value) == 401);
            }
            finally
            {
                tela.Close();
            }
        }

        [Fact]
        public void RegistrosEAbrirTelaInutilizacao_ListamOsSaltosDaFilial()
        {
            string tabela = Mes(new DateTime(2025, 8, 1), 983);
            foreach (long numero in new long[] { 1, 2, 5, 6 }) Nfce(tabela, 983, numero, 1);
            dynamic nfce = CriaNFCe();

            Assert.Equal(1, nfce.RegistrosInutilizacao("2025-08-01", 983));

            string[] salto = null;
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                Form tela = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "Inutilizacao");
                if (tela == null) return;
                timer.Stop();
                var grid = (DataGridView)tela.Controls.Find("dtgSaltos", true).Single();
                salto = grid.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["filiallacuna"].Value + "|" + r.Cells["iniciolacuna"].Value + "|" + r.Cells["finallacuna"].Value).ToArray();
                tela.Close();
            };
            timer.Start();
            Assert.True(nfce.AbrirTelaInutilizacao());
            timer.Dispose();
            Assert.Equal(new[] { "983|000000003|000000004" }, salto);
        }

        [Fact]
        public void ProcessarTodasInutilizacoes_PedeAoServicoAInutilizacaoDosSaltos()
        {
            // The gaps of the month given (3-4 and 7-8, on one till) are listed and voided; their
            // NFC-e are of the month's last day, so they are asked for at the end of the month's pass.
            var mes = new DateTime(2025, 2, 1);
            string tabela = Mes(mes, 988);
            foreach (long numero in new long[] { 1, 2, 5, 6, 9 }) Nfce(tabela, 988, numero, 1, data: "2025-02-28");
            dynamic nfce = CriaNFCe();
            using (var ws = new WsLocal(c => "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000988\"}}}"))
            using (Linear.Tests.LinearMonitorUITests.Apoio.RespondeMensagens(DialogResult.OK))
            {
                nfce.ProcessarTodasInutilizacoes("2025-02-01", 988);

                // The voiding runs in the background: wait until the requests stop coming.
                int vistos = -1;
                var relogio = Stopwatch.StartNew();
                while (relogio.Elapsed.TotalSeconds < 60 && (vistos == 0 || vistos != ws.Corpos("/WsNFCe/Inutilizar").Length))
                {
                    vistos = ws.Corpos("/WsNFCe/Inutilizar").Length;
                    for (int i = 0; i < 150; i++) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
                }
                // Each range is asked for once.
                Assert.Equal(new[] { "3-4", "7-8" }, ws.Corpos("/WsNFCe/Inutilizar").Select(Newtonsoft.Json.Linq.JObject.Parse)
                    .Where(j => (int)j["Loja"] == 988).Select(j => $"{j["NumINI"]}-{j["NumFIM"]}").OrderBy(f => f));
            }
        }

        [Fact]
        public void TabelaInutilizacao_SemIntervalo_GravaUmaLinhaPorNumeroComADataDoLog()
        {
            string tabela = Mes(new DateTime(2025, 8, 1), 986);
            foreach (long numero in new long[] { 1, 2, 5, 6 }) Nfce(tabela, 986, numero, 1);
            Executa("create table if not exists log986cfe2508 (caixa varchar(3) not null default '', num_cfe int not null default 0, serie int not null default 0, dt_doc date)");
            Executa("delete from log986cfe2508");
            Executa("insert into log986cfe2508 (caixa, num_cfe, serie, dt_doc) values ('1', 2, 1, '2025-08-12')");
            dynamic nfce = CriaNFCe();

            string relatorio = nfce.TabelaInutilizacao("2025-08-01", 986, false);
            try
            {
                DataTable numeros = BaseModel.ExecutaQueryDT($"select caixa, num_cfe, serie, filial, date_format(dt_doc, '%Y-%m-%d') dt from {relatorio} order by num_cfe");
                Assert.Equal(new[] { "1|3|1|986|2025-08-12", "1|4|1|986|2025-08-12" },
                    numeros.Rows.Cast<DataRow>().Select(r => $"{r["caixa"]}|{r["num_cfe"]}|{r["serie"]}|{r["filial"]}|{r["dt"]}"));
            }
            finally
            {
                Executa("drop table if exists " + relatorio);
            }
        }

        private static string Host(params string[] args)
        {
            string dir = Path.GetDirectoryName(typeof(ClsGeralNFCeTests).Assembly.Location);
            while (!Directory.Exists(Path.Combine(dir, "ConsomeWS", "example"))) dir = Path.GetDirectoryName(dir);
            string exe = Path.Combine(dir, "ConsomeWS", "example", "bin", "Debug", "net48", "ConsomeWSHost.exe");
            var inicio = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                StandardOutputEncoding = System.Text.Encoding.UTF8,
                WorkingDirectory = Path.GetDirectoryName(exe)
            };
            inicio.EnvironmentVariables["MONO_IOMAP"] = "all";
            inicio.EnvironmentVariables["LANG"] = "C.UTF-8"; // the host prints its answer in UTF-8
            using (Process processo = Process.Start(inicio))
            {
                var erro = processo.StandardError.ReadToEndAsync();
                string saida = processo.StandardOutput.ReadToEnd();
                Assert.True(processo.WaitForExit(60000));
                return saida + erro.Result;
            }
        }

        [Fact]
        public void Host_ProcessarPendentesGed_EnviaAsInutilizacoesSemGedEOComando()
        {
            string tabela = Mes(new DateTime(2025, 8, 1), 985);
            Nfce(tabela, 985, 501, 4, 102, tipoArq: 3, protocolo: "135250000000501");
            using (var ws = new WsLocal(c => "{}"))
            {
                string saida = Host("ProcessarPendentesGed", "2025-08-01", "985");

                Assert.Contains("ProcessarPendentesGed = True", saida);
                Assert.Contains("strRetorno = Um comando para execução do processamento de Pendentes GED", saida);
                Assert.Contains(ws.Servidor.Recebidas, r => r.Corpo.Contains("135250000000501") && r.Corpo.Contains("\"Loja\":\"985\"" ));
                Assert.Contains(ws.Corpos("/api/WsNFCe/upload"), c => c.Contains("\"TipoArquivo\":\"XML_PROCESSAR_PEND_GED\"") && c.Contains("\"strData\":\"2025-08-01\""));
            }
        }

        [Fact]
        public void ProcessarPendentesGed_RespostaComCStatEhFalha()
        {
            dynamic nfce = CriaNFCe();
            using (new WsLocal(c => "{\"XmlRetorno\":\"<retEnviNFe><cStat>999</cStat><xMotivo>Servico GED parado</xMotivo></retEnviNFe>\"}"))
            {
                string retorno = "";
                Assert.False(nfce.ProcessarPendentesGed("2025-08-01", 989, ref retorno));
                Assert.Equal("Não foi possível executar o comando.\nRetorno: 999 - Servico GED parado", retorno);
            }
        }

        [Fact]
        public void Host_InutilizarSaltos_InutilizaAsDuasFaixasDeUmaChamada()
        {
            Executa("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (980, 1, 3, 0)");
            Executa("replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa) values (1, 980, now(), '127.0.0.1')");
            using (var ws = new WsLocal(c => "{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Homologado\",\"nProt\":\"135250000000980\"}}}"))
            {
                string saida = Host("InutilizarSaltos", "980|1|1|3|4", "980|1|1|7|8");

                Assert.Contains("InutilizarSaltos = |1;980;1;3;4;102;Homologado;1|2;980;1;7;8;102;Homologado;1", saida);
                Assert.Equal(2, ws.Corpos("/WsNFCe/Inutilizar").Length);
            }
        }

        [Fact]
        public void Host_InutilizarSaltos_CaixaInativoNaoVaiAoServico()
        {
            Executa("delete from cadecf where filial = 987");
            string saida = Host("InutilizarSaltos", "987|9|1|3|4");
            Assert.Contains("InutilizarSaltos = |1;987;9;3;4;0;O caixa 9 não está ativo no sistema, verifique.;0", saida);
        }
    }
}
