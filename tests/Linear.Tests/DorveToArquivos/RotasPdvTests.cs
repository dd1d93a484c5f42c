using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using DorveTo.Controllers;
using Linear.Tests.ZenriVanIntegracoes;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToArquivos
{
    /// <summary>Routes the PDVs call besides the NFC-e ones, through their controllers, on stores 96x.</summary>
    public class RotasPdvTests
    {
        [Fact]
        public void ConsultasSG_IntegracaoBonds_PostaAAcaoDoPdv_EGravaOLogDaLojaECaixa()
        {
            const int loja = 962;
            using (var bonds = new ServidorLocal("{\"success\":\"true\",\"result\":{\"bonds_transaction_id\":\"BT-962\"}}"))
            {
                Executa("delete from integracao where filial = @f and nome_integracao = 'BONDS'", ("@f", loja));
                Executa("insert into integracao (nome_integracao, filial, base_url, username, pwd) values ('BONDS', @f, @u, 'usr962', 'pwd962')", ("@f", loja), ("@u", bonds.BaseUrl));
                Executa("delete from integracao_logs where filial = @f and nome_integracao = 'BONDSCLUB'", ("@f", loja));

                var dados = new ConsultasSGController().upload(new ConsultasSGController.DadosConsulta
                {
                    Caixa = "007", Loja = loja.ToString(), TipoArquivo = "INTEGRACAO_BONDS", IpCaixa = "registerPurchase",
                    ParametroConsulta = "action=registerPurchase&username={0}&password={1}&price=10"
                });

                Assert.Equal("BT-962", (string)dados["bonds_transaction_id"]);
                Assert.Equal("/api/ecommerce.php", bonds.Recebidas[0].Caminho);
                Assert.Equal("action=registerPurchase&username=usr962&password=pwd962&price=10", bonds.Recebidas[0].Corpo);
                Assert.Equal(1, Conta("select count(*) from integracao_logs where filial = @f and nome_integracao = 'BONDSCLUB' and id_origem = '007' and status = 1", ("@f", loja)));
            }
        }
    
        private static IDisposable Host(out int porta)
        {
            porta = PortaLivre();
            return WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } });
        }

        private static string Get(int porta, string rota)
        {
            using (var http = new HttpClient())
            {
                var resposta = http.GetAsync($"http://127.0.0.1:{porta}/{rota}").Result;
                string texto = resposta.Content.ReadAsStringAsync().Result;
                Assert.True(resposta.StatusCode == HttpStatusCode.OK, texto);
                return texto;
            }
        }

        private static long Valor(JToken obj, string nome) => (long)((JObject)obj).GetValue(nome, StringComparison.OrdinalIgnoreCase);

        [Fact]
        public void PdvLogs_ListaOPedidoDoCaixa_EOZipRecebidoEEmpacotadoEConcluiOPedido()
        {
            const int loja = 963;
            Executa("delete from wslinear_processamento where loja = @l", ("@l", loja));
            Executa("insert into wslinear_processamento (status, loja, caixa, data, processamento_id, pdv_logs_procs, email_destinatario) values (2, @l, 1, curdate(), 5, '15', 'suporte963@localhost')", ("@l", loja));
            long id = Conta("select max(id) from wslinear_processamento where loja = @l", ("@l", loja));

            using (Host(out int porta))
            using (var http = new HttpClient())
            {
                var pedidos = JArray.Parse(Get(porta, "api/PdvLogs?filial=963&caixa=1"));
                Assert.Equal(id, Valor(pedidos.Single(), "id"));

                var zipPdv = new MemoryStream();
                using (var z = new ZipArchive(zipPdv, ZipArchiveMode.Create, true))
                using (var w = new StreamWriter(z.CreateEntry("pdv.log").Open())) w.Write("log do caixa 1");
                var corpo = new MultipartFormDataContent { { new StringContent(id.ToString()), "numero" }, { new ByteArrayContent(zipPdv.ToArray()), "arquivo", "logs.zip" } };
                var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/PdvLogs/arquivo", corpo).Result;
                Assert.True(resposta.StatusCode == HttpStatusCode.OK, resposta.Content.ReadAsStringAsync().Result);
            }

            // The PDV's zip goes, with the day's API logs, into one package named by date and request.
            string pacote = EvneNex.Util.BuscarCaminhoLogsBase() + "PdvLogs\\" + DateTime.Now.ToString("yyyy-MM-dd") + "-" + id + ".zip";
            try
            {
                using (var z = ZipFile.OpenRead(pacote))
                    Assert.Contains(z.Entries, e => e.FullName.Replace('\\', '/').EndsWith("/" + id + ".zip"));
            }
            finally
            {
                File.Delete(pacote);
                Directory.Delete(EvneNex.Util.BuscarCaminhoLogsBase() + "PdvLogs\\PdvWSLogs\\" + DateTime.Now.ToString("yyyy-MM-dd") + "-" + id, true);
            }
            Assert.Equal(1, Conta("select count(*) from wslinear_processamento where id = @i and status = 1 and situacao like 'Arquivo salvo%'", ("@i", id)));
        }

        [Fact]
        public void RecriarArquivo_ListaOsPedidosPendentesDoCaixa()
        {
            const int loja = 964;
            Executa("delete from wslinear_processamento where loja = @l", ("@l", loja));
            Executa("insert into wslinear_processamento (status, loja, caixa, data, processamento_id, num_nfce) values (2, @l, 2, curdate(), 3, 4321), (1, @l, 2, curdate(), 3, 4322), (2, @l, 3, curdate(), 3, 4323)", ("@l", loja));

            using (Host(out int porta))
            {
                var pedidos = JArray.Parse(Get(porta, "api/RecriarArquivo?filial=964&caixa=2"));
                Assert.Equal(4321, Valor(pedidos.Single(), "numeroNFCe"));
            }
        }

        [Fact]
        public void RecriarArquivo_RetornoSemId_GravaASituacaoNoPedido()
        {
            Executa("delete from wslinear_processamento where loja = 964 and caixa = 9");
            Executa("insert into wslinear_processamento (status, loja, caixa, data, processamento_id, num_nfce, rv) values (2, 964, 9, '2025-07-10', 3, 4401, 55)");
            new RecriarArquivoController().upload(new DorveTo.DTO.Processamentos.ProcessamentoRegistros.RecriarArquivosDto { TipoArquivo = "RECRIARARQUIVO_PROCESSAR",
                stringJson = "{\"loja\":964,\"caixa\":9,\"numeroNFCe\":4401,\"rv\":55,\"data\":\"2025-07-10\",\"status\":0,\"situacao\":\"Sem XML no caixa\"}" });
            long gravado = Conta("select count(*) from wslinear_processamento where loja = 964 and caixa = 9 and status = 0 and situacao = 'Sem XML no caixa'");
            Executa("delete from wslinear_processamento where loja = 964 and caixa = 9");
            Assert.Equal(1, gravado);
        }

        [Fact]
        public void Contingencia539_AchaANumeracaoRejeitada_ERemoveAPedidoDoPdv()
        {
            const int loja = 965;
            int numero = new Random().Next(100000, 999999);
            string hoje = DateTime.Now.ToString("yyyy-MM-dd");
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, loja, "log965cfe" + DateTime.Now.ToString("yyMM"));
            string fin = "log965fin" + DateTime.Now.ToString("yyMM");
            Executa("create table if not exists " + fin + " (empresa int NOT NULL DEFAULT 0, caixa int NOT NULL DEFAULT 0, cupom int NOT NULL DEFAULT 0, data date NULL)");
            Executa("delete from " + tabela + " where loja = @l", ("@l", loja));
            Executa("insert into " + tabela + " (loja, caixa, serie, num_nfce, rv, data, status_arq, wscstat, chavenfe) values (@l, 1, 1, @n, 77, @d, 5, 539, @c)", ("@l", loja), ("@n", numero), ("@d", hoje), ("@c", "965-" + numero));

            try
            {
                using (Host(out int porta))
                using (var http = new HttpClient())
                {
                    var achados = JArray.Parse(Get(porta, $"api/Contingencia539?filial=965&caixa=1&datareg={hoje}&num_nfce={numero}"));
                    Assert.Single(achados);

                    var pedido = new JObject { ["Caixa"] = "1", ["Loja"] = "965", ["TipoArquivo"] = "CONTINGENCIA539_DADOSREMOVER", ["ParametroConsulta"] = $"965|1|1|0|{numero}|0|77|{hoje}" };
                    var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/Contingencia539", new StringContent(pedido.ToString(), Encoding.UTF8, "application/json")).Result;
                    string texto = resposta.Content.ReadAsStringAsync().Result;
                    Assert.Equal("1", (string)JObject.Parse(texto).GetValue("retorno", StringComparison.OrdinalIgnoreCase));
                }
            }
            finally
            {
                // The monitor's NAPP job reads every store's payment log of the month: this one has
                // only the columns the route reads.
                Executa("drop table if exists " + fin);
            }
            Assert.Equal(0, Conta("select count(*) from " + tabela + " where loja = @l and num_nfce = @n", ("@l", loja), ("@n", numero)));
        }

        [Fact]
        public void Contingencia539_ListaAsNumeracoesRejeitadasDoPeriodo()
        {
            string hoje = DateTime.Now.ToString("yyyy-MM-dd");
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            string fin = "log969fin" + DateTime.Now.ToString("yyMM");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Executa("create table if not exists " + fin + " (empresa int NOT NULL DEFAULT 0, caixa int NOT NULL DEFAULT 0, cupom int NOT NULL DEFAULT 0, data date NULL)");
            Executa("delete from " + tabela + " where loja = 969");
            Executa("insert into " + tabela + " (loja, caixa, serie, num_nfce, rv, data, status_arq, wscstat, chavenfe) values (969, 1, 1, 9691, 91, @d, 5, 539, '969-1'), (969, 1, 1, 9692, 92, @d, 5, 539, '969-2')", ("@d", hoje));
            Executa("insert into " + fin + " (empresa, caixa, cupom, data) values (969, 1, 91, @d), (969, 1, 92, @d)", ("@d", hoje));

            try
            {
                using (Host(out int porta))
                {
                    var achados = JArray.Parse(Get(porta, $"api/Contingencia539?filial=969&caixa=1&dataInicial={hoje}&dataFinal={hoje}"));
                    Assert.Equal(new long[] { 9691, 9692 }, achados.Select(a => Valor(a, "numeroNFCeAnterior")).OrderBy(n => n).ToArray());
                }
            }
            finally
            {
                Executa("drop table if exists " + fin);
            }
        }

        [Fact]
        public void Contingencia539_PeriodoDeDoisMeses_ListaOsPrimeirosDiasDoSegundoMes()
        {
            DateTime anterior = DateTime.Now.AddMonths(-1);
            string inicio = anterior.ToString("yyyy-MM") + "-28", primeiroDia = DateTime.Now.ToString("yyyy-MM") + "-01";
            string tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Executa("delete from " + new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(anterior) + " where loja = 9721");
            string[] fins = { "log9721fin" + anterior.ToString("yyMM"), "log9721fin" + DateTime.Now.ToString("yyMM") };
            foreach (string fin in fins)
                Executa("create table if not exists " + fin + " (empresa int NOT NULL DEFAULT 0, caixa int NOT NULL DEFAULT 0, cupom int NOT NULL DEFAULT 0, data date NULL)");
            Executa("delete from " + tabela + " where loja = 9721");
            Executa("insert into " + tabela + " (loja, caixa, serie, num_nfce, rv, data, status_arq, wscstat, chavenfe) values (9721, 1, 1, 97211, 11, @d, 5, 539, '9721-1')", ("@d", primeiroDia));

            try
            {
                using (Host(out int porta))
                {
                    var achados = JArray.Parse(Get(porta, $"api/Contingencia539?filial=9721&caixa=1&dataInicial={inicio}&dataFinal={DateTime.Now:yyyy-MM-dd}"));
                    Assert.Equal(97211, Valor(achados.Single(), "numeroNFCeAnterior"));
                }
            }
            finally
            {
                foreach (string fin in fins)
                    Executa("drop table if exists " + fin);
            }
        }

        /// <summary>
        /// The one mail an SMTP client sends to 127.0.0.1:587 (where the package mail goes), after
        /// STARTTLS with a certificate made here; null when none arrived.
        /// </summary>
        private static System.Threading.Tasks.Task<string> ServidorSmtp()
        {
            string pasta = Path.Combine(Path.GetTempPath(), "smtp020_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("sh", "-c \"openssl req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=127.0.0.1 -keyout k.pem -out c.pem 2>/dev/null" +
                " && openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey k.pem -in c.pem -out c.pfx\"") { WorkingDirectory = pasta, UseShellExecute = false }).WaitForExit();
            var certificado = new System.Security.Cryptography.X509Certificates.X509Certificate2(Path.Combine(pasta, "c.pfx"), "");
            Directory.Delete(pasta, true);
            var ouvinte = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 587);
            ouvinte.Start();
            return System.Threading.Tasks.Task.Run(() =>
            {
                var espera = ouvinte.AcceptTcpClientAsync();
                if (!espera.Wait(30000)) { ouvinte.Stop(); return null; }
                using (var cliente = espera.Result)
                {
                    Stream fluxo = cliente.GetStream();
                    var leitor = new StreamReader(fluxo);
                    Action<string> responde = linha => { var b = Encoding.ASCII.GetBytes(linha + "\r\n"); fluxo.Write(b, 0, b.Length); };
                    responde("220 local");
                    string comando, mensagem = null;
                    while ((comando = leitor.ReadLine()) != null && !comando.StartsWith("QUIT"))
                    {
                        if (comando.StartsWith("EHLO")) responde(fluxo is System.Net.Security.SslStream ? "250 local" : "250-local\r\n250 STARTTLS");
                        else if (comando == "STARTTLS")
                        {
                            responde("220 pronto");
                            var ssl = new System.Net.Security.SslStream(fluxo);
                            ssl.AuthenticateAsServer(certificado, false, System.Security.Authentication.SslProtocols.Tls | System.Security.Authentication.SslProtocols.Tls12, false);
                            fluxo = ssl;
                            leitor = new StreamReader(ssl);
                        }
                        else if (comando == "DATA")
                        {
                            responde("354 continue");
                            var corpo = new StringBuilder();
                            string linha;
                            while ((linha = leitor.ReadLine()) != null && linha != ".") corpo.AppendLine(linha);
                            if (linha == ".") mensagem = corpo.ToString();
                            responde("250 recebida");
                        }
                        else responde("250 ok");
                    }
                    ouvinte.Stop();
                    return mensagem;
                }
            });
        }

        [Fact]
        public void PdvLogs_Arquivo_EnviaOPacoteDeLogsPorEmailAoDestinatarioDoPedido()
        {
            Executa("delete from wslinear_processamento where id = 930001");
            Executa("insert into wslinear_processamento (id, status, loja, caixa, serie, data, num_nfce, rv, tipoproc, situacao, processamento_id, pdv_logs_procs, email_destinatario) " +
                    "values (930001, 2, 930, 1, 1, curdate(), 0, 0, 1, 'pedido', 5, '15', 'suporte930@loja.example')");
            var validacao = ServicePointManager.ServerCertificateValidationCallback;
            ServicePointManager.ServerCertificateValidationCallback = (a, b, c, d) => true;   // the certificate made here
            try
            {
                var email = ServidorSmtp();
                using (Host(out int porta))
                using (var http = new HttpClient())
                using (var zip = new MemoryStream())
                {
                    using (var arquivo = new ZipArchive(zip, ZipArchiveMode.Create, true))
                    using (var escrita = new StreamWriter(arquivo.CreateEntry("pdv.log").Open()))
                        escrita.Write("log do caixa 1");
                    var corpo = new MultipartFormDataContent { { new StringContent("930001"), "numero" }, { new ByteArrayContent(zip.ToArray()), "arquivo", "930001.zip" } };
                    Assert.Equal(HttpStatusCode.OK, http.PostAsync($"http://127.0.0.1:{porta}/api/PdvLogs/arquivo", corpo).Result.StatusCode);
                }

                string mensagem = email.Result;
                Assert.NotNull(mensagem);
                Assert.Contains("To: suporte930@loja.example", mensagem);
                Assert.Contains("Subject: ARQUIVOS PDV/WSLINEAR", mensagem);
                Assert.Contains("-930001.zip", mensagem);
            }
            finally
            {
                ServicePointManager.ServerCertificateValidationCallback = validacao;
            }
        }

        [Fact]
        public void EnviaVersaoSelf_GravaAsVersoesDoCaixa()
        {
            Executa("delete from cadecf_dados where num_loja = 995");
            var versoes = new JObject { ["VersaoDriverPdv"] = "1.2.3", ["DataDriver"] = "2025-07-01", ["VersaoSelfPdv"] = "4.5", ["DataSelf"] = "2025-07-02", ["VersaoLinxtef"] = "7.1",
                                        ["DataLinxtef"] = "2025-07-03", ["VersaoVelleTo"] = "9.9", ["DataVelleTo"] = "2025-07-04", ["VersaoClisitef"] = "6.0", ["DataClisitef"] = "2025-07-05" };

            using (Host(out int porta))
            using (var http = new HttpClient())
            {
                var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/EnviaVersaoSelf/enviar/995/3", new StringContent(versoes.ToString(), Encoding.UTF8, "application/json")).Result;
                Assert.Equal("true", resposta.Content.ReadAsStringAsync().Result);
            }
            Assert.Equal(1, Conta("select count(*) from cadecf_dados where num_loja = 995 and num_ecf = 3 and dt_atualizacao = curdate() and ver_driverdll = '1.2.3' and ver_self = '4.5' and ver_nfcedll = '9.9' and ver_clisitefdll = '6.0'"));
        }

        [Fact]
        public void DadosNFCe_ContaRejeitadasEContingenciasDaLojaNoMes()
        {
            const int loja = 966;
            var dia = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1).AddMonths(-1);
            string tabela = "wslinear" + dia.ToString("MMyy") + "_arqs";
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(dia);
            // The product count reads the NCM check that the monitor's job 131 builds.
            if (!EvneNex.Model.BaseModel.TabelaExiste("es1_validancm", null))
                new DorveTo.Model.AnaliseNFCe.PainelAnaliseNFCe(DateTime.Now, 0).ProcessarNCM();
            Executa("delete from " + tabela + " where loja = @l", ("@l", loja));
            Executa("insert into " + tabela + " (loja, caixa, serie, num_nfce, data, status_arq, chavenfe) values (@l, 1, 1, 1, @d, 5, '966-1'), (@l, 1, 1, 2, @d, 5, '966-2'), (@l, 1, 1, 3, @d, 9, '966-3'), (@l, 1, 1, 4, @d, 1, '966-4')", ("@l", loja), ("@d", dia.ToString("yyyy-MM-dd")));

            using (Host(out int porta))
            {
                var dados = JObject.Parse(Get(porta, "api/DadosNFCe/966/" + dia.ToString("yyyy-MM-dd") + "/001"));
                Assert.Equal(2, Valor(dados, "rejeitados"));
                Assert.Equal(1, Valor(dados, "contingencias"));
            }
        }

        [Fact]
        public void ImportacaoColetor_LevaOsItensDoCupomParaAColeta()
        {
            const int loja = 967;
            long rv = new Random().Next(100000, 999999);
            string tabela = "log967venda" + DateTime.Now.ToString("MMyy");
            Executa("create table if not exists " + tabela + " (data date NULL, caixa varchar(3) NOT NULL DEFAULT '', cupom varchar(6) NOT NULL DEFAULT '', item int NOT NULL DEFAULT 0, " +
                    "codbusca varchar(20) NOT NULL DEFAULT '', codprod bigint NOT NULL DEFAULT 0, quant decimal(16,3) NOT NULL DEFAULT 0, total decimal(16,2) NOT NULL DEFAULT 0, desconto decimal(16,2) NOT NULL DEFAULT 0, tipo int NOT NULL DEFAULT 1)");
            Executa("insert into " + tabela + " (data, caixa, cupom, item, codbusca, codprod, quant, total, desconto, tipo) values (curdate(), '004', @rv, 1, '7890000009671', 9671, 2, 10, 1, 1)", ("@rv", rv.ToString("000000")));
            Executa("delete from coletor_produto where filial = @l", ("@l", loja));

            // The ERP writes decimals as the store's machine does (pt-BR regional settings).
            var cultura = System.Globalization.CultureInfo.DefaultThreadCurrentCulture;
            System.Globalization.CultureInfo.DefaultThreadCurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            try
            {
                using (Host(out int porta))
                using (var http = new HttpClient())
                {
                    var corpo = new JObject { ["dadosImportacaoColetor"] = new JArray(new JObject { ["Loja"] = loja, ["Data"] = DateTime.Now.ToString("yyyy-MM-dd"), ["Caixa"] = 4, ["RV"] = rv, ["ValorTotal"] = 9 }) };
                    var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/importacaocoletor", new StringContent(corpo.ToString(), Encoding.UTF8, "application/json")).Result;
                    string texto = resposta.Content.ReadAsStringAsync().Result;
                    Assert.True(resposta.StatusCode == HttpStatusCode.OK && texto != "null", texto);
                }
            }
            finally
            {
                System.Globalization.CultureInfo.DefaultThreadCurrentCulture = cultura;
                // The monitor's NAPP job reads every store's sales log of the last months: this
                // one has only the columns the route reads.
                Executa("drop table if exists " + tabela);
            }
            Assert.Equal(1, Conta("select count(*) from coletor_produto where filial = @l and es1_cod = 9671 and codbarra = '7890000009671' and quantidade = 2 and valor = 4.5", ("@l", loja)));
        }
    }
}
