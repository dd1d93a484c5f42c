using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.CydeRoPainel
{
    [Collection("EvneNex banco")]
    public partial class PainelTests
    {
        private static string Chave(int loja, long numero) => $"35250800000000000191650{loja:000}{numero:000000000}100000000000".Substring(0, 44);

        // Loja com as NFC-e 1, 2, 5 e 6 do caixa 1 em agosto/2025: o salto é 3..4.
        internal static void SemeiaSaltoDeAgosto(int loja)
        {
            var tabela = new wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 8, 15));
            Executa($"delete from {tabela} where loja = @l", ("@l", loja));
            Executa("delete from cydero_fxinut where Filial = @l", ("@l", loja));
            foreach (var numero in new long[] { 1, 2, 5, 6 })
                new wsLinear_arqs
                {
                    NomeTabela = tabela, data = "2025-08-10", datamov = "2025-08-10", hora = "10:00:00",
                    NomeArq = "NFCe" + Chave(loja, numero), loja = loja, caixa = 1, serie = 1,
                    num_nfce = numero, rv = numero, tipo_arq = 1, WsCstat = 100, ChaveNFe = Chave(loja, numero)
                }.Gravar();
        }

        [Fact]
        public void Painel_AbreComAsAbasDoMonitor()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            using (var painel = new FrmPainel())
            {
                painel.Show();
                Application.DoEvents();
                try
                {
                    var abas = painel.tbPages.TabPages.Cast<TabPage>().Select(t => t.Name).ToList();
                    Assert.Equal(new[] { "tabDadosNFCe", "tbGraphs", "tabSG", "tabADM", "tabConfig" }, abas);

                    var gerente = painel.tbPages.TabPages["tabDadosNFCe"].Controls.OfType<TabControl>().Single();
                    Assert.Equal(new[] { "tabNFCe", "tabCaixas", "tbInutilizacao", "tbExportacao" },
                                 gerente.TabPages.Cast<TabPage>().Select(t => t.Name));
                    // The row menu of the monitor grid carries its eleven actions.
                    var monitor = gerente.TabPages["tabNFCe"].Controls.Find("DtgMonitor", true).OfType<DataGridView>().Single();
                    Assert.Equal(11, monitor.ContextMenuStrip.Items.Count);
                }
                finally
                {
                    clsGeralPainel.timerVerificaAPI?.Stop();
                    painel.Close();
                }
            }
        }

        [Fact]
        public void TabelaInutilizacao_GravaOsSaltosDaFilial()
        {
            SemeiaSaltoDeAgosto(931);

            string tabela = new ConsomeWS.clsGeralNFCe().TabelaInutilizacao("2025-08-01", 931);
            try
            {
                DataTable saltos = BaseModel.ExecutaQueryDT("select empresa, caixa, serie, num_inicial, num_final from " + tabela);
                DataRow salto = Assert.Single(saltos.Rows.Cast<DataRow>());
                Assert.Equal(931, Convert.ToInt32(salto["empresa"]));
                Assert.Equal(1, Convert.ToInt32(salto["caixa"]));
                Assert.Equal(3, Convert.ToInt32(salto["num_inicial"]));
                Assert.Equal(4, Convert.ToInt32(salto["num_final"]));
            }
            finally
            {
                Executa("drop table if exists " + tabela);
            }
        }

        [Fact]
        public void GravarValorRegistrosInutilizacao_EscreveAQuantidadeDeSaltos()
        {
            SemeiaSaltoDeAgosto(932);
            var saida = new StringWriter();
            TextWriter anterior = Console.Out;
            Console.SetOut(saida);
            try
            {
                Assert.Equal(1, new ConsomeWS.clsGeralNFCe().GravarValorRegistrosInutilizacao("2025-08-20", 932));
            }
            finally
            {
                Console.SetOut(anterior);
            }
            Assert.Equal("1", saida.ToString().Trim());
        }

        [Fact]
        public void InutilizarSaltos_PedeAoServicoEDevolveORetornoDaSefaz()
        {
            int porta;
            var livre = new TcpListener(IPAddress.Loopback, 0);
            livre.Start();
            porta = ((IPEndPoint)livre.LocalEndpoint).Port;
            livre.Stop();

            var servico = new HttpListener();
            servico.Prefixes.Add($"http://127.0.0.1:{porta}/");
            servico.Start();
            string pedido = null;
            Task atendimento = Task.Run(() =>
            {
                HttpListenerContext ctx = servico.GetContext();
                pedido = ctx.Request.Url.AbsolutePath + " " + new StreamReader(ctx.Request.InputStream).ReadToEnd();
                byte[] resposta = Encoding.UTF8.GetBytes("{\"Xml\":\"\",\"Response\":{\"infInut\":{\"cStat\":102,\"xMotivo\":\"Inutilizacao de numero homologado\",\"nProt\":\"135250000000009\"}}}");
                ctx.Response.ContentType = "application/json";
                ctx.Response.OutputStream.Write(resposta, 0, resposta.Length);
                ctx.Response.Close();
            });

            Executa("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (933, 1, 3, 0)");
            Executa("replace into wslinear_cxlive (caixa, loja, datahora, IpCaixa) values (1, 933, now(), '127.0.0.1')");
            Executa("insert into wslinear_configuracoes (base_url, habilitado, porta_liberada_no_firewall) values (@u, 1, 1)", ("@u", $"http://127.0.0.1:{porta}/"));
            try
            {
                string retorno = new ConsomeWS.clsGeralNFCe().InutilizarSaltos(new[] { "933|1|1|3|4" });

                Assert.True(atendimento.Wait(TimeSpan.FromSeconds(30)));
                Assert.StartsWith("/WsNFCe/Inutilizar ", pedido);
                Assert.Contains("\"NumINI\":3", pedido);
                Assert.Contains("\"NumFIM\":4", pedido);
                Assert.Equal("|1;933;1;3;4;102;Inutilizacao de numero homologado;1", retorno);
            }
            finally
            {
                servico.Close();
                Executa("delete from wslinear_configuracoes where base_url = @u", ("@u", $"http://127.0.0.1:{porta}/"));
            }
        }

        [Fact]
        public void LinhaDeComando_TabelaInutilizacaoCriaATabelaDosSaltos()
        {
            SemeiaSaltoDeAgosto(934);
            DataTable antes = BaseModel.ExecutaQueryDT("show tables like 'rel_logcfe%'");
            string exe = typeof(FrmPainel).Assembly.Location;

            var inicio = new ProcessStartInfo("mono", $"\"{exe}\" \"--painelnfce-tabelainutilizacao|2025-08-01|934\"")
            {
                UseShellExecute = false,
                WorkingDirectory = Path.GetDirectoryName(exe)
            };
            inicio.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process processo = Process.Start(inicio))
                Assert.True(processo.WaitForExit(60000));

            var novas = BaseModel.ExecutaQueryDT("show tables like 'rel_logcfe%'").Rows.Cast<DataRow>().Select(r => r[0].ToString())
                .Except(antes.Rows.Cast<DataRow>().Select(r => r[0].ToString())).ToList();
            try
            {
                string tabela = Assert.Single(novas);
                DataRow salto = Assert.Single(BaseModel.ExecutaQueryDT("select empresa, num_inicial, num_final from " + tabela).Rows.Cast<DataRow>());
                Assert.Equal(934, Convert.ToInt32(salto["empresa"]));
                Assert.Equal(3, Convert.ToInt32(salto["num_inicial"]));
            }
            finally
            {
                foreach (string tabela in novas) Executa("drop table if exists " + tabela);
            }
        }
    }
}
