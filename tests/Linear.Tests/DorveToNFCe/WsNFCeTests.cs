using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Reflection;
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
    public class WsNFCeTests : IDisposable
    {
        /// <summary>The pfx the start writes from empresa_cert goes away with each test.</summary>
        public void Dispose()
        {
            File.Delete(EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "\\file" + Cnpj.Substring(0, 8) + ".pfx");
        }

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
        internal static void SemearLoja(string urlSefaz, int Loja = Loja, string Cnpj = Cnpj)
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
            // The URLs are the state's (shared by its stores): a test that reaches no SEFAZ leaves them alone.
            for (int servico = 1; urlSefaz != null && servico <= 6; servico++)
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
        internal static string Chave(int numero, string Cnpj = Cnpj) =>
            "13" + DateTime.Now.ToString("yyMM") + Cnpj + "65" + "001" + numero.ToString("000000000") + "1" + "12345678" + "0";

        [Fact]
        public void ConsultaChave_AutorizadaNaSefaz_MarcaOArquivoEOLogComoAutorizados()
        {
            int numero = new Random().Next(100000, 999999);
            string chave = Chave(numero);
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            string logCfe = "log093cfe" + DateTime.Now.ToString("yyMM");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, Loja, logCfe);
            Executa("insert into " + tabela + " (loja, chavenfe, status_arq) values (@l, @c, 5)", ("@l", Loja), ("@c", chave));
            Executa("insert into " + logCfe + " (num_cfe, caixa, serie, chv_cfe, cod_sit) values (@n, '001', '1', @c, '99')", ("@n", numero), ("@c", chave));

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
                    Assert.Equal("1", (string)r["tipoRetorno"]);
                    Assert.Contains("<chNFe>" + chave + "</chNFe>", sefaz.Recebidos[0]);
                    Assert.Equal(1, Conta("select count(*) from " + tabela + " where chavenfe = @c and wscstat = 100 and status_arq = 1 and wsNProt_trans = '113250000012345'", ("@c", chave)));
                    Assert.Equal(1, Conta("select count(*) from " + logCfe + " where chv_cfe = @c and cod_sit = '00'", ("@c", chave)));
                }
            }
        }

        /// <summary>
        /// Runs a job in the stores' culture (pt-BR, in which the code writes and reads amounts), also on
        /// the threads it starts, as the API runs under LANG=pt_BR.UTF-8.
        /// </summary>
        internal static void NaCulturaDaLoja(Action job)
        {
            var cultura = System.Globalization.CultureInfo.CurrentCulture;
            var padrao = System.Globalization.CultureInfo.DefaultThreadCurrentCulture;
            System.Globalization.CultureInfo.CurrentCulture = System.Globalization.CultureInfo.DefaultThreadCurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            try { job(); }
            finally
            {
                System.Globalization.CultureInfo.CurrentCulture = cultura;
                System.Globalization.CultureInfo.DefaultThreadCurrentCulture = padrao;
            }
        }

        /// <summary>An unsigned NFC-e of store 93 as the PDV sends it.</summary>
        internal static string NFCe(string chave) =>
            "<NFe xmlns=\"http://www.portalfiscal.inf.br/nfe\"><infNFe Id=\"NFe" + chave + "\" versao=\"4.00\"><ide><cUF>13</cUF><cNF>12345678</cNF><natOp>VENDA</natOp>" +
            "<mod>65</mod><serie>1</serie><nNF>" + int.Parse(chave.Substring(25, 9)) + "</nNF><dhEmi>" + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss") + "-04:00</dhEmi><tpNF>1</tpNF><idDest>1</idDest>" +
            "<cMunFG>1302603</cMunFG><tpImp>4</tpImp><tpEmis>1</tpEmis><cDV>" + chave.Substring(43) + "</cDV><tpAmb>2</tpAmb><finNFe>1</finNFe><indFinal>1</indFinal><indPres>1</indPres>" +
            "<procEmi>0</procEmi><verProc>1.0</verProc></ide><emit><CNPJ>" + chave.Substring(6, 14) + "</CNPJ><xNome>LOJA TESTE 93</xNome><enderEmit><xLgr>RUA A</xLgr><nro>1</nro><xBairro>CENTRO</xBairro>" +
            "<cMun>1302603</cMun><xMun>MANAUS</xMun><UF>AM</UF><CEP>69000000</CEP></enderEmit><IE>123456789</IE><CRT>3</CRT></emit>" +
            "<det nItem=\"1\"><prod><cProd>1001</cProd><cEAN>SEM GTIN</cEAN><xProd>NOTA FISCAL EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL</xProd><NCM>22021000</NCM><CFOP>5102</CFOP>" +
            "<uCom>UN</uCom><qCom>1.0000</qCom><vUnCom>2.50</vUnCom><vProd>2.50</vProd><cEANTrib>SEM GTIN</cEANTrib><uTrib>UN</uTrib><qTrib>1.0000</qTrib><vUnTrib>2.50</vUnTrib><indTot>1</indTot></prod>" +
            "<imposto><ICMS><ICMS00><orig>0</orig><CST>00</CST><modBC>3</modBC><vBC>2.50</vBC><pICMS>18.00</pICMS><vICMS>0.45</vICMS></ICMS00></ICMS></imposto></det>" +
            "<total><ICMSTot><vBC>2.50</vBC><vICMS>0.45</vICMS><vICMSDeson>0.00</vICMSDeson><vFCP>0.00</vFCP><vBCST>0.00</vBCST><vST>0.00</vST><vFCPST>0.00</vFCPST><vFCPSTRet>0.00</vFCPSTRet>" +
            "<vProd>2.50</vProd><vFrete>0.00</vFrete><vSeg>0.00</vSeg><vDesc>0.00</vDesc><vII>0.00</vII><vIPI>0.00</vIPI><vIPIDevol>0.00</vIPIDevol><vPIS>0.00</vPIS><vCOFINS>0.00</vCOFINS>" +
            "<vOutro>0.00</vOutro><vNF>2.50</vNF></ICMSTot></total><transp><modFrete>9</modFrete></transp><pag><detPag><tPag>01</tPag><vPag>2.50</vPag></detPag></pag></infNFe></NFe>";

        [Fact]
        public void Autorizacao_AssinaETransmiteANota_EDevolveOProtocolo()
        {
            NaCulturaDaLoja(() =>
            {
                int numero = new Random().Next(100000, 999999);
                string chave = Chave(numero);
                using (var sefaz = new SefazLocal(p =>
                    "<retEnviNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>104</cStat><xMotivo>Lote processado</xMotivo>" +
                    "<cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><protNFe versao=\"4.00\"><infProt><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><chNFe>" + chave + "</chNFe>" +
                    "<dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><nProt>113250000054321</nProt><digVal>AAAA</digVal><cStat>100</cStat><xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></retEnviNFe>"))
                {
                    SemearLoja(sefaz.Url);
                    int porta = PortaLivre();
                    using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                    {
                        var r = Enviar(porta, new { Loja = Loja.ToString(), Caixa = "001", TipoArquivo = "XML_NORMAL", ChaveNFCe = chave, XMLEnvio = NFCe(chave) });

                        Assert.True((string)r["tipoRetorno"] == "1", r.ToString());
                        Assert.Contains("<nProt>113250000054321</nProt>", (string)r["xmlRetorno"]);
                        string enviado = sefaz.Recebidos.Find(x => x.Contains("enviNFe"));
                        Assert.NotNull(enviado);
                        Assert.Contains("<SignatureValue>", enviado);
                        Assert.Contains("<qrCode>", enviado);
                        // On a thread of its own the authorized NFC-e is stored, with the note's vNF, in the month's table and the store's log.
                        Assert.Equal(1, Linear.Tests.DorveToArquivos.UploadTests.Aguarda(() => Conta("select count(*) from wslinear" + DateTime.Now.ToString("MMyy") + "_arqs where chavenfe = @c and vlrnfce = 2.50", ("@c", chave))));
                        Assert.Equal(1, Linear.Tests.DorveToArquivos.UploadTests.Aguarda(() => Conta("select count(*) from log093cfe" + DateTime.Now.ToString("yyMM") + " where chv_cfe = @c and vl_cfe = 2.50", ("@c", chave))));
                    }
                }
        
            });
        }

        [Fact]
        public void Cancelamento_EnviaOEventoAssinado_EDevolveORegistro()
        {
            string chave = Chave(new Random().Next(100000, 999999));
            using (var sefaz = new SefazLocal(p =>
                "<retEnvEvento versao=\"1.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><idLote>1</idLote><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cOrgao>13</cOrgao><cStat>128</cStat>" +
                "<xMotivo>Lote de Evento Processado</xMotivo><retEvento versao=\"1.00\"><infEvento><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cOrgao>13</cOrgao><cStat>135</cStat>" +
                "<xMotivo>Evento registrado e vinculado a NF-e</xMotivo><chNFe>" + chave + "</chNFe><tpEvento>110111</tpEvento><xEvento>Cancelamento registrado</xEvento><nSeqEvento>1</nSeqEvento>" +
                "<dhRegEvento>2025-07-10T10:05:00-04:00</dhRegEvento><nProt>113250000099999</nProt></infEvento></retEvento></retEnvEvento>"))
            {
                SemearLoja(sefaz.Url);
                int porta = PortaLivre();
                using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                {
                    var r = Enviar(porta, new { Loja = Loja.ToString(), Caixa = "001", TipoArquivo = "XML_CANCELARNFCE", ChaveNFCe = chave, ProtocoloNFCe = "113250000054321" });

                    Assert.True(((string)r["strXmlRetEv"]).Contains("<cStat>135</cStat>"), r.ToString());
                    Assert.Contains("<procEventoNFe", (string)r["retXML"]);
                    string enviado = sefaz.Recebidos.Find(x => x.Contains("envEvento"));
                    Assert.Contains("<nProt>113250000054321</nProt>", enviado);
                    Assert.Contains("<tpEvento>110111</tpEvento>", enviado);
                    Assert.Contains("<SignatureValue>", enviado);
                }
            }
        }

        [Fact]
        public void PendenteProcessamento_NotaSalvaSemPrefixo_ContinuaNaPasta()
        {
            const string chave = "13250793930001000193650010000099311000099319";
            string arquivo = EvneNex.Util.RetornarDiretorioPendenteProcessamento(Loja) + "\\NFe" + chave + "-procNFe.xml.009";
            DorveTo.Model.Processamentos.XMLPendenteBDMysql.SalvarNFCePendenteProcessamento(EvneNex.Model.TipoArquivo.XML_NORMAL, "<nfeProc/>", Loja, 9, chave);
            try
            {
                Assert.True(DorveTo.Model.Processamentos.XMLPendenteBDMysql.RenomearNFCePendenteProcessamentoInsert(EvneNex.Model.TipoArquivo.XML_NORMAL, Loja, 9, chave));
                Assert.Contains("nfeProc", File.ReadAllText(arquivo));
            }
            finally { File.Delete(arquivo); }
        }

        [Fact]
        public void Cancelamento_SemEventoNoRetorno_GravaOCancelamentoNoArquivoDoMes()
        {
            NaCulturaDaLoja(() =>
            {
                string chave = Chave(new Random().Next(100000, 999999));
                string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
                new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
                Executa("insert into " + tabela + " (loja, caixa, chavenfe, status_arq) values (@l, 1, @c, 1)", ("@l", Loja), ("@c", chave));
                try
                {
                    // what the cancellation queues for its thread when the authority's answer carries no event
                    var dados = new Dictionary<string, object> { ["RetXML"] = "", ["StrRetorno"] = null, ["StrXmlEnvio"] = "", ["StrRetEv"] = null, ["TipoProc"] = 3, ["Loja"] = Loja,
                        ["RV"] = 0L, ["iTipoArq"] = 1, ["UsuarioCancelamento"] = "0", ["MotivoCancelamento"] = "0",
                        ["DadosTX"] = new DorveTo.Controllers.WsNFCeController.DadosTX { Loja = Loja.ToString(), Caixa = "001", ChaveNFCe = chave } };
                    typeof(DorveTo.Model.WsNFCe).GetMethod("ThProcXML_Canc", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(new DorveTo.Model.WsNFCe(), new object[] { dados });

                    Assert.Equal(1, Conta("select count(*) from " + tabela + " where chavenfe = @c and status_arq = 2", ("@c", chave)));
                }
                finally
                {
                    Executa("delete from " + tabela + " where chavenfe = @c", ("@c", chave));
                }
            });
        }

        [Fact]
        public void ConsultaChave_Rejeicao613ComMotivoCurto_CorrigeAChaveNoArquivoEnoLog()
        {
            string chave = Chave(new Random().Next(100000, 999999));
            string nova = chave.Substring(0, 34) + "9" + chave.Substring(35, 8);
            nova += EvneNex.Util.Calcula_DV(nova);
            string tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
            string logCfe = "log093cfe" + DateTime.Now.ToString("yyMM");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, Loja, logCfe);
            Executa("insert into " + tabela + " (loja, chavenfe, status_arq) values (@l, @c, 5)", ("@l", Loja), ("@c", chave));
            Executa("insert into " + logCfe + " (num_cfe, caixa, serie, chv_cfe, cod_sit) values (1, '001', '1', @c, '00')", ("@c", chave));
            try
            {
                using (var sefaz = new SefazLocal(p =>
                    "<retConsSitNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>613</cStat>" +
                    "<xMotivo>Rejeicao: Chave de Acesso difere da existente em BD</xMotivo><cUF>13</cUF><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><chNFe>" + chave + "</chNFe></retConsSitNFe>"))
                {
                    SemearLoja(sefaz.Url);
                    int porta = PortaLivre();
                    using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                        Enviar(porta, new { Loja = Loja.ToString(), Caixa = "001", TipoArquivo = "XML_CONSULTACHAVE", ChaveNFCe = chave });
                }

                Assert.Equal(1, Conta("select count(*) from " + tabela + " where chavenfe = @c", ("@c", nova)));
                Assert.Equal(1, Conta("select count(*) from " + logCfe + " where chv_cfe = @c", ("@c", nova)));
            }
            finally
            {
                Executa("delete from " + tabela + " where chavenfe in (@c, @n)", ("@c", chave), ("@n", nova));
                Executa("delete from " + logCfe + " where chv_cfe in (@c, @n)", ("@c", chave), ("@n", nova));
            }
        }

        [Fact]
        public void Inutilizacao_DeFaixa_EnviaOPedidoAssinado_EDevolveAFaixaHomologada()
        {
            int ini = new Random().Next(100000, 899999);
            string ano = DateTime.Now.ToString("yy");
            using (var sefaz = new SefazLocal(p =>
                "<retInutNFe versao=\"4.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\"><infInut><tpAmb>2</tpAmb><verAplic>AM4.00</verAplic><cStat>102</cStat>" +
                "<xMotivo>Inutilizacao de numero homologado</xMotivo><cUF>13</cUF><ano>" + ano + "</ano><CNPJ>" + Cnpj + "</CNPJ><mod>65</mod><serie>1</serie>" +
                "<nNFIni>" + ini + "</nNFIni><nNFFin>" + (ini + 2) + "</nNFFin><dhRecbto>2025-07-10T10:00:00-04:00</dhRecbto><nProt>113250000077777</nProt></infInut></retInutNFe>"))
            {
                SemearLoja(sefaz.Url);
                int porta = PortaLivre();
                using (WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { $"http://127.0.0.1:{porta}/" } }))
                using (var http = new HttpClient())
                {
                    var corpo = new JObject { ["Caixa"] = 1, ["Loja"] = Loja, ["SerieNFCe"] = "1", ["Data"] = DateTime.Now.ToString("yyyy-MM-dd"),
                                              ["NumINI"] = ini, ["NumFIM"] = ini + 2, ["MotivoInut"] = "SALTO DE NUMERACAO NO CAIXA 001" };
                    var resposta = http.PostAsync($"http://127.0.0.1:{porta}/WsNFCe/Inutilizar", new StringContent(corpo.ToString(), Encoding.UTF8, "application/json")).Result;
                    string texto = resposta.Content.ReadAsStringAsync().Result;
                    var infInut = (JObject.Parse(texto)["response"] as JObject)?["infInut"];

                    Assert.True(infInut != null && (int)infInut["cStat"] == 102, texto);
                    Assert.Equal("113250000077777", (string)infInut["nProt"]);
                    string enviado = sefaz.Recebidos.Find(x => x.Contains("inutNFe"));
                    Assert.Contains("<nNFIni>" + ini + "</nNFIni>", enviado);
                    Assert.Contains("<SignatureValue>", enviado);
                }
            }
        }
    }
}
