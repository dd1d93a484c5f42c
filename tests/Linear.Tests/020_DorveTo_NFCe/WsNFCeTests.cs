using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading;
using EvneNex.DB;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToNFCe
{
    /// <summary>
    /// POST api/WsNFCe through the running host, against the local MariaDB, with the SEFAZ
    /// web services of the store's state pointed (webservices_nfce) at a local SOAP 1.2 listener.
    /// </summary>
    public class WsNFCeTests
    {
        internal const int Loja = 93;
        internal const string Cnpj = "93930001000193";

        internal static void Executa(string sql, params (string nome, object valor)[] parametros)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                foreach (var p in parametros)
                {
                    var par = comando.CreateParameter();
                    par.ParameterName = p.nome;
                    par.Value = p.valor;
                    comando.Parameters.Add(par);
                }
                comando.ExecuteNonQuery();
            }
        }

        internal static long Conta(string sql, params (string nome, object valor)[] parametros)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                foreach (var p in parametros)
                {
                    var par = comando.CreateParameter();
                    par.ParameterName = p.nome;
                    par.Value = p.valor;
                    comando.Parameters.Add(par);
                }
                return Convert.ToInt64(comando.ExecuteScalar());
            }
        }

        internal static int PortaLivre()
        {
            var l = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int porta = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return porta;
        }

        /// <summary>Store 93 (AM, homologation) with an A1 certificate made here (empty password).</summary>
        internal static void SemearLoja(string urlSefaz)
        {
            string pasta = Path.Combine(Path.GetTempPath(), "cert020_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            var openssl = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("sh",
                "-c \"openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj '/CN=LOJA TESTE 93:" + Cnpj + "' -keyout k.pem -out c.pem 2>/dev/null" +
                " && openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey k.pem -in c.pem -out c.pfx\"") { WorkingDirectory = pasta, UseShellExecute = false });
            openssl.WaitForExit();
            byte[] pfx = File.ReadAllBytes(Path.Combine(pasta, "c.pfx"));
            Directory.Delete(pasta, true);

            Executa("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_uf, emp_ufibge, emp_csc, emp_idtoken) values (@c, 'LOJA TESTE 93', 'LOJA 93', @cnpj, 'AM', 13, 'CSC93', 1)",
                    ("@c", Loja.ToString()), ("@cnpj", Cnpj));
            Executa("replace into empresa_cert (emp_codigo, cer_pass, cer_a1) values (@c, '', @a1)", ("@c", Loja.ToString()), ("@a1", pfx));
            foreach (var p in new[] { ("PDV_NFCE_TIPO_AMBIENTE", "2"), ("PDV_NFCE_TIMEOUT_WS", "10000"), ("NFCE_APLICACAO_PROCESSA_XML", "3"), ("PDV_NFCE_VERSAO_LAYOUT", "4.00"), ("PDV_NFCE_FORCAR_CONTINGENCIA", "0") })
                Executa("replace into parametro (empresa, pr_chave, pr_valor) values (@e, @k, @v)", ("@e", Loja), ("@k", p.Item1), ("@v", p.Item2));
            for (int servico = 1; servico <= 6; servico++)
                Executa("replace into webservices_nfce (autorizador, versao, modelo, ambiente, servico_id, url) values ('AM', 4, '65', 2, @s, @u)",
                        ("@s", servico), ("@u", urlSefaz + "servico" + servico));
            // As the start's ParametrosWS does: the stores' A1 certificates go from the database to pfx files.
            EvneNex.Util.WS_Download_Certificados();
        }

        /// <summary>Answers each SOAP 1.2 request in the nfeResultMsg layout with the body made by responder.</summary>
        internal sealed class SefazLocal : IDisposable
        {
            private readonly HttpListener _listener = new HttpListener();
            public readonly string Url;
            public readonly List<string> Recebidos = new List<string>();

            public SefazLocal(Func<string, string> responder)
            {
                Url = $"http://127.0.0.1:{PortaLivre()}/";
                _listener.Prefixes.Add(Url);
                _listener.Start();
                new Thread(() =>
                {
                    while (_listener.IsListening)
                    {
                        HttpListenerContext ctx;
                        try { ctx = _listener.GetContext(); } catch { return; }
                        string pedido = new StreamReader(ctx.Request.InputStream).ReadToEnd();
                        lock (Recebidos) Recebidos.Add(pedido);
                        string acao = ctx.Request.ContentType ?? "";
                        acao = acao.Substring(acao.IndexOf("wsdl/") + 5).TrimEnd('"');
                        string corpo = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://www.w3.org/2003/05/soap-envelope\">" +
                                       "<soap:Body><nfeResultMsg xmlns=\"http://www.portalfiscal.inf.br/nfe/wsdl/" + acao + "\">" + responder(pedido) +
                                       "</nfeResultMsg></soap:Body></soap:Envelope>";
                        byte[] bytes = Encoding.UTF8.GetBytes(corpo);
                        ctx.Response.ContentType = "application/soap+xml; charset=utf-8";
                        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                        ctx.Response.Close();
                    }
                }) { IsBackground = true }.Start();
            }

            public void Dispose() { _listener.Close(); }
        }

        internal static JObject Enviar(int porta, object dadosTX)
        {
            using (var http = new HttpClient())
            {
                var resposta = http.PostAsync($"http://127.0.0.1:{porta}/api/WsNFCe",
                    new StringContent(JObject.FromObject(dadosTX).ToString(), Encoding.UTF8, "application/json")).Result;
                string texto = resposta.Content.ReadAsStringAsync().Result;
                Assert.True(resposta.StatusCode == HttpStatusCode.OK, texto);
                Assert.False(string.IsNullOrEmpty(texto) || texto == "null", "sem resposta: " + texto);
                return JObject.Parse(texto);
            }
        }

        [Fact]
        public void StatusServico_ConsultaASefazDaUfDaLojaComOCertificado()
        {
            using (var sefaz = new SefazLocal(p =>
                "<retConsStatServ versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic>" +
                "<cStat>107</cStat><xMotivo>Servico em Operacao</xMotivo><cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><tMed>1</tMed></retConsStatServ>"))
            {
                SemearLoja(sefaz.Url);
                int porta = PortaLivre();
                using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                {
                    var r = Enviar(porta, new { Loja = Loja.ToString(), Caixa = "001", TipoArquivo = "XML_STATUSWS" });

                    Assert.True((string)r["tipoRetorno"] == "1", r.ToString());
                    Assert.Contains("<cStat>107</cStat>", (string)r["xmlRetorno"]);
                    Assert.Single(sefaz.Recebidos);
                    Assert.Contains("<xServ>STATUS</xServ>", sefaz.Recebidos[0]);
                    Assert.Contains("<cUF>13</cUF>", sefaz.Recebidos[0]);
                }
            }
        }

        /// <summary>An access key of store 93 issued this month, with the number given.</summary>
        internal static string Chave(int numero) =>
            "13" + DateTime.Now.ToString("yyMM") + Cnpj + "65" + "001" + numero.ToString("000000000") + "1" + "12345678" + "0";

        [Fact]
        public void ConsultaChave_AutorizadaNaSefaz_MarcaOArquivoEOLogComoAutorizados()
        {
            int numero = new Random().Next(100000, 999999);
            string chave = Chave(numero);
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            string logCfe = "log093cfe" + DateTime.Now.ToString("yyMM");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Executa("create table if not exists " + logCfe + " (chv_cfe varchar(44) NOT NULL DEFAULT '', cod_sit varchar(2) NOT NULL DEFAULT '')");
            Executa("insert into " + tabela + " (loja, chavenfe, status_arq) values (@l, @c, 5)", ("@l", Loja), ("@c", chave));
            Executa("insert into " + logCfe + " (chv_cfe, cod_sit) values (@c, '99')", ("@c", chave));

            using (var sefaz = new SefazLocal(p =>
                "<retConsSitNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>100</cStat>" +
                "<xMotivo>Autorizado o uso da NF-e</xMotivo><cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><chNFe>" + chave + "</chNFe>" +
                "<protNFe versao=\"4.00\"><infProt><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><chNFe>" + chave + "</chNFe><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto>" +
                "<nProt>113250000012345</nProt><digVal>AAAA</digVal><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></retConsSitNFe>"))
            {
                SemearLoja(sefaz.Url);
                int porta = PortaLivre();
                using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                {
                    var r = Enviar(porta, new { Loja = Loja.ToString(), Caixa = "001", TipoArquivo = "XML_CONSULTACHAVE", ChaveNFCe = chave });

                    Assert.True(((string)r["xmlRetorno"]).Contains("<cStat>100</cStat>"), r.ToString());
                    Assert.Contains("<chNFe>" + chave + "</chNFe>", sefaz.Recebidos[0]);
                    Assert.Equal(1, Conta("select count(*) from " + tabela + " where chavenfe = @c and wscstat = 100 and status_arq = 1 and wsNProt_trans = '113250000012345'", ("@c", chave)));
                    Assert.Equal(1, Conta("select count(*) from " + logCfe + " where chv_cfe = @c and cod_sit = '00'", ("@c", chave)));
                }
            }
        }
    }
}
