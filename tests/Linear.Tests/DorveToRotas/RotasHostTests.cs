using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Linear.Tests.DorveToApi;
using Linear.Tests.ZenriVanIntegracoes;
using Microsoft.Owin.Hosting;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// Back-office routes of the WSLinear API called through the running host (WebApp.Start&lt;Startup&gt;
    /// on a free 127.0.0.1 port), on rows of companies 971..979 seeded in the local MariaDB.
    /// </summary>
    public class RotasHostTests
    {
        /// <summary>The API host on a free local port; each call answers the response status and body.</summary>
        internal sealed class Api : IDisposable
        {
            private readonly IDisposable _host;
            private readonly HttpClient _http = new HttpClient();
            private readonly string _base;

            public Api()
            {
                int porta = HostTests.PortaLivre();
                _base = $"http://127.0.0.1:{porta}/";
                _host = WebApp.Start<DorveTo.Startup>(new StartOptions { Urls = { _base } });
            }

            public (HttpStatusCode status, string corpo) Chamar(HttpMethod metodo, string rota, string json = null)
            {
                var pedido = new HttpRequestMessage(metodo, _base + rota);
                if (json != null) pedido.Content = new StringContent(json, Encoding.UTF8, "application/json");
                var resposta = _http.SendAsync(pedido).Result;
                return (resposta.StatusCode, resposta.Content.ReadAsStringAsync().Result);
            }

            public JToken Get(string rota)
            {
                var (status, corpo) = Chamar(HttpMethod.Get, rota);
                Assert.True(status == HttpStatusCode.OK, rota + ": " + corpo);
                return JToken.Parse(corpo);
            }

            public void Dispose()
            {
                _http.Dispose();
                _host.Dispose();
            }
        }

        private static object Valor(string sql, params (string, object)[] parametros) => Banco.Ler(sql, parametros).Single().Values.First();

        [Fact]
        public void Faixas_ReservaBlocoSeguinteDaSerie_PromoveOReservadoEEncerraPeloStatus()
        {
            Banco.Executar("delete from cadecf_faixa where filial = 971");
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc, nfce_reserva) values ('971', '97100000000171', 100)");
            using (var api = new Api())
            {
                var primeira = api.Get("api/Consulta/1?caixa=4&filial=971");              // straight into use
                var reservada = api.Get("api/Consulta/1?caixa=4&filial=971&reserva=1");  // next block of the series, kept open
                Assert.Equal(0, Convert.ToInt32(Valor("select status from cadecf_faixa where filial = 971 and inicial = 102")));
                var promovida = api.Get("api/Consulta/1?caixa=4&filial=971");             // the open block goes into use
                var encerrada = api.Get("api/Consulta?caixa=4&filial=971&serie=1&inicial=102&final=201&tipo=N");
                var invalida = api.Get("api/Consulta?caixa=4&filial=971&serie=1&inicial=102&final=201&tipo=X");

                Assert.Equal(new[] { 1L, 2L, 101L }, new[] { (long)primeira["serie"], (long)primeira["inicio"], (long)primeira["final"] });
                Assert.Equal(new[] { 1L, 102L, 201L }, new[] { (long)reservada["serie"], (long)reservada["inicio"], (long)reservada["final"] });
                Assert.Equal(102L, (long)promovida["inicio"]);
                Assert.True((bool)encerrada);
                Assert.False((bool)invalida);

                // The checkout's RV behind the last exported one: a new range after the series' last, RV moved past the exported one
                string tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(new DateTime(2025, 7, 10));
                Banco.Executar("delete from " + tabela + " where loja = 971");
                Banco.Executar("insert into " + tabela + " (data, datamov, caixa, rv, num_nfce, serie, loja) values ('2025-07-10', now(), 6, 500, 500, 1, 971)");
                var atrasado = Assert.Single(api.Get("api/ConsutaSGFaixaRV/buscar/971/6/1/2025-07-10/400"));
                var emDia = Assert.Single(api.Get("api/ConsutaSGFaixaRV/buscar/971/6/1/2025-07-10/600"));
                Assert.InRange((int)atrasado["rv"], 500, 10499);
                Assert.Equal(5001, (int)atrasado["faixanumercaoinicial"]);
                Assert.Equal("5001:7000:1", Banco.Ler("select inicial, final, status from cadecf_faixa where filial = 971 and caixa = 6").Select(f => f["inicial"] + ":" + f["final"] + ":" + f["status"]).Single());
                Assert.Equal(600, (int)emDia["rv"]);
            }
            var faixas = Banco.Ler("select inicial, status from cadecf_faixa where filial = 971 and caixa = 4 order by inicial");
            Assert.Equal(new[] { "2:2", "102:2" }, faixas.Select(f => f["inicial"] + ":" + f["status"]).ToArray());
            Assert.Equal("1", Valor("select nfce_serie from empresa where emp_codigo = '971'"));
        }

        [Fact]
        public void Cadastros_EmpresaClientePeloCpfEProdutoIncluidoAlteradoPesquisadoEExcluido()
        {
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc, emp_fantasia) values ('972', '97200000000172', 'LOJA 972')");
            Banco.Executar("replace into cg1 (cg1_cod, cg1_nome, cg1_cpf, cg1_end, cg1_numero, cg1_bairro, cg1_cidade, cg1_uf, cg1_cep, cg1_ibge, cg1_email) values " +
                           "(972001, 'CLIENTE 972', '97200000172', 'RUA A', '10', 'CENTRO', 'SANTOS', 'SP', '11000000', '3548500', 'c972@x')");
            Banco.Executar("replace into cg1 (cg1_cod, cg1_nome, cg1_cgc, cg1_end, cg1_numero, cg1_bairro, cg1_cidade, cg1_uf, cg1_cep, cg1_ibge, cg1_inscestadual, cg1_email) values " +
                           "(972002, 'MERCADO 972', '97200000000272', 'RUA B', '20', 'CENTRO', 'SANTOS', 'SP', '11000000', '3548500', '972972', 'm972@x')");
            Banco.Executar("delete from es1p where es1_cod = 972501");
            using (var api = new Api())
            {
                var empresa = api.Get("api/Empresa/972");
                var cliente = api.Get("api/DadosCliente?cpfcnpj=97200000172&filial=972");
                var clienteCnpj = api.Get("api/DadosCliente?cpfcnpj=97200000000272&filial=972");
                var incluido = api.Chamar(HttpMethod.Post, "api/Produtos", "{\"codigo\":972501,\"descricao\":\"ARROZ 972\"}");
                var alterado = api.Chamar(HttpMethod.Put, "api/Produtos/972501", "{\"codigo\":972501,\"descricao\":\"ARROZ TIPO 1 972\"}");
                var lido = api.Get("api/Produtos/972501");
                var pesquisado = api.Chamar(HttpMethod.Post, "api/Produtos/PesquisarPorCriterio", "[{\"Nome\":\"es1_desc\",\"Valor\":\"'ARROZ TIPO 1 972'\",\"Operador\":\"=\"}]");
                var excluido = api.Chamar(HttpMethod.Delete, "api/Produtos/972501");
                var inexistente = api.Chamar(HttpMethod.Delete, "api/Produtos/972501");

                Assert.Equal("97200000000172", (string)empresa["emp_cgc"]);
                Assert.Equal("97200000172|CLIENTE 972|RUA A|10||CENTRO|3548500|SANTOS|SP|11000000|1058|Brasil||c972@x", (string)cliente["linha"]);
                Assert.Equal("97200000000272|MERCADO 972|RUA B|20||CENTRO|3548500|SANTOS|SP|11000000|1058|Brasil||972972||m972@x", (string)clienteCnpj["linha"]);
                Assert.Equal(HttpStatusCode.OK, incluido.status);
                Assert.Equal(HttpStatusCode.OK, alterado.status);
                Assert.Equal("ARROZ TIPO 1 972", (string)lido["descricao"]);
                Assert.Equal(972501L, (long)Assert.Single(JArray.Parse(pesquisado.corpo))["codigo"]);
                Assert.Equal(HttpStatusCode.OK, excluido.status);
                Assert.Equal(HttpStatusCode.NotFound, inexistente.status);
            }
            Assert.Empty(Banco.Ler("select es1_cod from es1p where es1_cod = 972501"));
        }

        [Fact]
        public void LiberacaoRemota_GravaOPedidoDoCaixa_ERespondeOSupervisorQueLiberouOuZeroSeRecusou()
        {
            Banco.Executar("delete from liberacaopdv where empresa = 973");
            using (var api = new Api())
            {
                const string consulta = "api/LiberacaoRemota?empresa=973&caixa=2&datahora=2025-07-10%2010:00:00&cupom=";
                var enviada = api.Get("api/LiberacaoRemota?empresa=973&operador=8&caixa=2&observacao=desconto%20d'agua&datahora=2025-07-10%2010:00:00&cupom=55&codtipoliberacao=3");
                var pendente = api.Get(consulta + "55");
                Banco.Executar("update liberacaopdv set status = 1, usuariolibera = 42 where empresa = 973 and cupom = 55");
                var liberada = api.Get(consulta + "55");
                Banco.Executar("update liberacaopdv set status = 2 where empresa = 973 and cupom = 55");
                var recusada = api.Get(consulta + "55");

                Assert.True((bool)enviada);
                Assert.Equal("desconto d'agua", Valor("select observacao from liberacaopdv where empresa = 973 and caixa = 2 and cupom = 55 and operador = 8 and codtipoliberacao = 3"));
                Assert.Equal("", (string)pendente);
                Assert.Equal("42", (string)liberada);
                Assert.Equal("0", (string)recusada);
            }
        }

        [Fact]
        public void Biometria_ListaOperadoresDaFilial_GravaEExcluiADigital()
        {
            Banco.Executar("delete from operador where empresa = 974");
            Banco.Executar("delete from operador_biometria where filial = 974");
            Banco.Executar("insert into operador (numero, nome, empresa) values (974001, 'OPERADOR 974', 974)");
            Banco.Executar("replace into parametro (empresa, pr_chave, pr_valor) values (974, 'PDV_QUANTIDADE_DIGITAIS_LIBERACAO', '3')");
            using (var api = new Api())
            {
                var operadores = api.Get("api/Biometria?filial=974");
                var quantidade = api.Get("api/Biometria?filial=974&filtro=1&tipo=1");
                var gravada = api.Get("api/Biometria?filial=974&key=k974&opr=974001&biFIR=FIR974&template=T974&MarcaModelo=2");
                Assert.Equal("FIR974", Valor("select template from operador_biometria where filial = 974 and id_opr = 974001 and idmarcamodelo = 2"));
                Assert.Equal(1, Convert.ToInt32(Valor("select biometria from operador where numero = 974001")));
                var excluida = api.Get("api/Biometria?filial=974&opr=974001&MarcaModelo=2");

                var operador = Assert.Single(operadores);
                Assert.Equal("974001", (string)operador["codigo"]);
                Assert.Equal("OPERADOR 974", (string)operador["nome"]);
                Assert.Equal(3, (int)Assert.Single(quantidade)["pr_valor"]);
                Assert.True((bool)gravada);
                Assert.True((bool)excluida);
            }
            Assert.Empty(Banco.Ler("select id from operador_biometria where filial = 974"));
        }

        [Fact]
        public void Sgr_ExportaOPedidoDaLojaDoCnpj_ASuaUltimaCargaEAsUnidades()
        {
            const string cnpj = "97500000000175";
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc) values ('975', @c)", ("@c", cnpj));
            Banco.Executar("replace into cg1 (cg1_cod, cg1_nome) values (975001, 'CLIENTE 975')");
            Banco.Executar("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (975501, 'FEIJAO 975', '789975'), (975502, 'OLEO 975', '789976')");
            Banco.Executar("delete from pv1 where pv1_empresa = 975");
            Banco.Executar("delete from pv2 where pv1_empresa = 975");
            Banco.Executar("delete from pv1_ifood where pv1_empresa = 975");
            Banco.Executar("insert into pv1 (pv1_cod, pv1_empresa, pv1_prevenda, pv1_dav, cg1_cod) values (9751, 975, 57, 0, 975001), (9752, 975, 58, 0, 975001)");
            Banco.Executar("insert into pv2 (pv1_cod, pv1_empresa, pv2_nitem, es1_cod, pv2_quant, pv2_vunit, pv2_totitem) values " +
                           "(9751, 975, 1, 975501, 2, 5, 10), (9751, 975, 2, 975502, 1, 8, 8), (9752, 975, 1, 975501, 1, 5, 5)");
            Banco.Executar("insert into pv1_ifood (pv1_cod, pv1_empresa, pv1_frete) values (9751, 975, 6.5)");
            long ifood = Convert.ToInt64(Valor("select id from pv1_ifood where pv1_empresa = 975"));
            Banco.Executar("delete from pv2_ifood where id_order = @i", ("@i", ifood));
            Banco.Executar("insert into pv2_ifood (id_order, es1_cod, ordenacao, ifood_observacoes) values (@i, 975502, 1, 'sem sal')", ("@i", ifood));
            Banco.Executar("replace into carga_sgr (empresa, data_exportacao) values ('975', '2025-07-10 08:30:00')");
            Banco.Executar("replace into st_um (tab_cod, tab_desc, tab_valor) values ('Z5', 'FARDO 975', '1,5')");
            using (var api = new Api())
            {
                var pedido = ((JObject)api.Get("api/Sgr/Pedido/57/" + cnpj + "/3")).Properties().Single().Value;
                var carga = ((JObject)api.Get("api/Sgr/Carga/Data/" + cnpj)).Properties().Single().Value;
                var unidades = ((JObject)api.Get("api/Sgr/Carga/TipoCarga/st_um/" + cnpj)).Properties().Single().Value;

                Assert.Equal(new[] { "FEIJAO 975:10.00:", "OLEO 975:8.00:sem sal" },
                             pedido.Select(i => (string)i["es1_desc"] + ":" + ((decimal)i["pv2_TotItem"]).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) + ":" + (string)i["ifood_observacoes"]).OrderBy(x => x).ToArray());
                Assert.All(pedido, i => Assert.Equal(6.5m, (decimal)i["pv1_frete"]));
                Assert.Equal("975", (string)Assert.Single(carga)["empresa"]);
                var fardo = unidades.Single(u => (string)u["tab_cod"] == "Z5");
                Assert.Equal("1.5", (string)((JObject)fardo).Properties().Last().Value);
            }
        }

        [Fact]
        public void CresceVendas_IniciaATransacaoNoServidorDaLoja_EDevolveARecusaComOStatusDele()
        {
            var shopId = Guid.NewGuid().ToString();
            using (var aceita = new ServidorLocal("{\"response\":{\"shop_id\":\"" + shopId + "\",\"discounts\":{\"products\":[],\"subtotal\":10.5}}}"))
            using (var recusa = new ServidorLocal("{\"errors\":\"loja invalida\"}", 422))
            using (var api = new Api())
            {
                const string carrinho = "{\"Registro\":\"12345678909\",\"Itens\":[]}";
                Banco.Integracao("CRESCEVENDAS", 976, "2", aceita.BaseUrl, "loja976@teste.local", "token-976");
                var iniciada = api.Chamar(HttpMethod.Post, "api/CresceVendas/CresceVendasTransacoes/iniciar/976/000123/007", carrinho);
                Banco.Integracao("CRESCEVENDAS", 976, "2", recusa.BaseUrl, "loja976@teste.local", "token-976");
                var recusada = api.Chamar(HttpMethod.Post, "api/CresceVendas/CresceVendasTransacoes/iniciar/976/000124/007", carrinho);

                Assert.True(iniciada.status == HttpStatusCode.OK, iniciada.corpo);
                Assert.True(shopId == (string)JObject.Parse(iniciada.corpo)["shop_id"], iniciada.corpo);
                Assert.Equal("/admin/api/v2/shops", Assert.Single(aceita.Recebidas).Caminho);
                Assert.Equal((HttpStatusCode)422, recusada.status);
                Assert.Equal("loja invalida", (string)JObject.Parse(recusada.corpo)["errors"]);
            }
        }

        [Fact]
        public void IDever_IdentificaOClientePeloCpfNoServidorDaLoja()
        {
            using (var servidor = new ServidorLocal("{\"statusCode\":200,\"message\":\"ok\",\"data\":{\"nomeRazao\":\"Cliente 977\",\"cpfCnpj\":\"12345678909\",\"idPessoa\":977}}"))
            using (var api = new Api())
            {
                Banco.Integracao("IDEVER", 977, "1", servidor.BaseUrl, "app-977", "segredo-977");

                var pessoa = api.Get("api/idever/ideverTransacoes/identificar/12345678909/977/000789/007/" + Guid.NewGuid());

                Assert.Equal(977, (int)pessoa["data"]["idPessoa"]);
                Assert.Equal("/pessoa/cpf/12345678909?appid=app-977&appsecret=segredo-977", Assert.Single(servidor.Recebidas).Caminho);
            }
        }

        [Fact]
        public void SmartTefENps_GravamVendaCanceladaEAvaliacaoDaLoja()
        {
            Banco.Executar("delete from smarttef_vendas where filial = 978");
            var guid = Guid.NewGuid().ToString();
            string venda = "{\"Filial\":978,\"Cupom\":\"978\",\"Caixa\":\"007\",\"ValorTotalVenda\":\"15.90\",\"StatusTransacao\":1,\"Data\":\"" + DateTime.Today.ToString("yyyy-MM-dd") + "\",\"Operador\":\"12\"}";
            using (var api = new Api())
            {
                var concluida = api.Chamar(HttpMethod.Post, "api/SmartTef/Transacoes/Concluir", venda);
                var cancelada = api.Chamar(HttpMethod.Post, "api/SmartTef/Transacoes/Cancelar", venda.Replace("\"Operador\"", "\"CancelarTransacao\":true,\"Operador\""));
                var avaliada = api.Chamar(HttpMethod.Post, "api/NpsFrenteDeLoja/Concluir", "[{\"Guid\":\"" + guid + "\",\"Loja\":978,\"Data\":\"" + DateTime.Today.ToString("yyyy-MM-dd") +
                                          "\",\"Cupom\":\"000321\",\"Caixa\":\"007\",\"Descricao\":\"Atendimento\",\"PontuacaoEscolhida\":9,\"PontuacaoNps\":8.5,\"NomeAplicacao\":\"PDV\"}]");

                Assert.Equal("true", concluida.corpo);
                Assert.Equal("true", cancelada.corpo);
                Assert.Equal("true", avaliada.corpo);
            }
            var linha = Assert.Single(Banco.Ler("select valor, excluir from smarttef_vendas where filial = 978 and cupom = '000978'"));
            Assert.Equal(15.9m, Convert.ToDecimal(linha["valor"]));
            Assert.Equal(1, Convert.ToInt32(linha["excluir"]));
            Assert.Equal(8.5m, Convert.ToDecimal(Valor("select pontuacao_nps from nps_frentedeloja_dados where id = @id", ("@id", guid))));
        }

        [Fact]
        public void Shipay_PagamentoDoCaixaNoProvedor_EPedidoDesconhecidoComoErroDeNegocio()
        {
            using (var provedor = new Linear.Tests.CyviVia.ProvedorLocal())
            using (var api = new Api())
            {
                Linear.Tests.CyviVia.ShipayTransacoesTests.Cadastrar(979, "T79", provedor.Url);
                provedor.Rotas["POST /pdvauth"] = (200, "{\"access_token\":\"tok-979\",\"refresh_token\":\"ref-979\"}");
                provedor.Rotas["POST /order"] = (201, "{\"order_id\":\"ord-979\",\"status\":\"pending\",\"qr_code_text\":\"000201pix979\",\"wallet\":\"pix\"}");
                provedor.Rotas["GET /order/nao-existe"] = (404, "{}");

                var pago = api.Chamar(HttpMethod.Post, "api/Shipay/Transacoes/Pagamento/979/T79",
                                      "{\"order_ref\":\"RV979\",\"total\":10.5,\"wallet\":\"pix\",\"items\":[{\"item_title\":\"ARROZ\",\"quantity\":1,\"unit_price\":10.5,\"sku\":\"1\",\"ean\":\"789\"}]}");
                var desconhecido = api.Chamar(HttpMethod.Get, "api/Shipay/Transacoes/Pagamento/979/T79/nao-existe");

                Assert.True(pago.status == HttpStatusCode.OK, pago.corpo);
                Assert.Contains("000201pix979", pago.corpo);
                Assert.Contains("\"order_ref\":\"RV979\"", provedor.Recebidos.Single(r => r.Rota == "POST /order").Corpo);
                Assert.Equal(HttpStatusCode.BadRequest, desconhecido.status);
            }
        }

        [Fact]
        public void LinearTransportador_SalvaAsConfiguracoesLidasDepois_EPedeReinicio()
        {
            var anterior = Banco.Ler("select habilitado, identificador, habilitar_todos_pdvs from wstransportador_configuracoes where id = 1").SingleOrDefault();
            try
            {
                using (var api = new Api())
                {
                    var salva = api.Chamar(HttpMethod.Post, "api/LinearTransportador/SalvarConfiguracoes",
                                           "{\"Habilitado\":false,\"Identificador\":\"LOJA-979'A\",\"HabilitarTodosPdvs\":true}");
                    var configuracoes = api.Get("api/LinearTransportador/Configuracoes");
                    var reiniciar = api.Get("api/LinearTransportador/ReinicializacaoNecessaria");

                    Assert.Equal("true", salva.corpo);
                    Assert.False((bool)configuracoes["habilitado"]);
                    Assert.Equal("LOJA-979'A", (string)configuracoes["identificador"]);
                    Assert.True((bool)configuracoes["habilitarTodosPdvs"]);
                    Assert.True((bool)reiniciar);

                    api.Get("api/LinearTransportador/Reiniciar");
                    Assert.False((bool)api.Get("api/LinearTransportador/ReinicializacaoNecessaria"));
                }
            }
            finally
            {
                if (anterior == null)
                    Banco.Executar("delete from wstransportador_configuracoes where id = 1");
                else
                    Banco.Executar("update wstransportador_configuracoes set habilitado = @h, identificador = @i, habilitar_todos_pdvs = @t where id = 1",
                                   ("@h", anterior["habilitado"]), ("@i", anterior["identificador"]), ("@t", anterior["habilitar_todos_pdvs"]));
            }
        }

        [Fact]
        public void Painel_DevolveOsXmlsGuardadosDaNotaDenegadaEDaNumeracaoInutilizada()
        {
            Banco.Executar("replace into empresa (emp_codigo, emp_cgc) values ('973', '97300000000173')");
            const string denegada = "35250797300000000173650010000000011000000011", inutilizada = "35250797300000000173650010000000021000000021";
            string arquivoDenegada = EvneNex.Util.ResolverPathLogXML(973, EvneNex.Model.Enums.TipoPath.proc_Denegacao, EvneNex.Model.Enums.TipoDocumento.NFCe, denegada);
            string arquivoInutilizada = EvneNex.Util.ResolverPathLogXML(973, EvneNex.Model.Enums.TipoPath.proc_Inutilizacao, EvneNex.Model.Enums.TipoDocumento.NFCe, inutilizada);
            foreach (var (arquivo, xml) in new[] { (arquivoDenegada, "<denegada973/>"), (arquivoInutilizada, "<inutilizada973/>") })
            {
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(arquivo.Replace('\\', '/')));
                System.IO.File.WriteAllText(arquivo, xml);
            }
            string Linha(string chave, int status) => "{\"strDataRec\":\"" + DateTime.Today.ToString("yyyy-MM-dd") + "\",\"StrChaveNFe\":\"" + chave + "\",\"nCaixa\":7,\"nStatus\":" + status +
                                                     ",\"nLojaNFCe\":973,\"iSerieNFCe\":1,\"lNumNFCe\":1,\"lNRV\":1,\"Status_arq\":" + status + ",\"modelo\":65}";
            try
            {
                using (var api = new Api())
                {
                    var resposta = api.Chamar(HttpMethod.Post, "api/Painel", new JObject
                    {
                        ["TipoArquivo"] = "XML_RECRIAR",
                        ["Rows"] = "[" + Linha(denegada, 10) + "," + Linha(inutilizada, 4) + "]"
                    }.ToString());

                    Assert.True(resposta.status == HttpStatusCode.OK, resposta.corpo);
                    var arquivos = JArray.Parse(resposta.corpo);
                    Assert.Equal(new[] { "<denegada973/>", "<inutilizada973/>" }, arquivos.Select(a => (string)a["file"]).ToArray());
                    Assert.All(arquivos, a => Assert.EndsWith(".007", (string)a["fileName"]));
                    Assert.Contains(denegada, (string)arquivos[0]["fileName"]);
                }
            }
            finally
            {
                System.IO.File.Delete(arquivoDenegada);
                System.IO.File.Delete(arquivoInutilizada);
            }
        }
    }
}
