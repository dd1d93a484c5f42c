using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers;
using DorveTo.Controllers.Scudra;
using DorveTo.Model;
using DorveTo.Model.Scudra;
using EvneNex.DB;
using Xunit;
using static Linear.Tests.DorveToNFCe.WsNFCeTests;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// PDV query routes of the WSLinear API through their controllers, on rows seeded in the local
    /// MariaDB (each test uses its own keys).
    /// </summary>
    public class RotasConsultasTests
    {
        private static object Valor(string sql, params (string nome, object valor)[] parametros)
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
                return comando.ExecuteScalar();
            }
        }

        private static T Controlador<T>(T controlador) where T : ApiController
        {
            controlador.Request = new HttpRequestMessage();
            controlador.Configuration = new HttpConfiguration();
            return controlador;
        }

        [Fact]
        public void ConsultasSG_DespachaPeloTipoDeArquivo()
        {
            var controlador = Controlador(new ConsultasSGController());

            // WS_DATAHORA option "2" answers the database server's date and time
            var dataHora = controlador.upload(new ConsultasSGController.DadosConsulta
            { Caixa = "1", Loja = "921", TipoArquivo = "WS_DATAHORA", ParametroConsulta = new string(new[] { '2' }) });
            // WS_STATUSOPERACIONAL records the checkout's heartbeat
            Executa("delete from wslinear_cxlive where loja = 921");
            Executa("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'PDV_NFCE_TIPO_AMBIENTE', '2')");
            var status = controlador.upload(new ConsultasSGController.DadosConsulta
            { Caixa = "3", Loja = "921", TipoArquivo = "WS_STATUSOPERACIONAL", IpCaixa = "127.0.0.1", ParametroConsulta = "0", dataContigenciaAuto = "15" });
            // INTEGRACAO_BONDS posts the form to the e-commerce host of the store's BONDS row; IpCaixa names the action
            Dictionary<string, object> bonds;
            using (var ecommerce = new Linear.Tests.ZenriVanIntegracoes.ServidorLocal("{\"success\":true,\"result\":\"tok-921\"}"))
            {
                Executa("replace into integracao (nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret, token, username, pwd, versao, observacao) " +
                        "values ('BONDS', 921, 0, @u, 1, '', '', '', 'loja921', 'senha921', '', '')", ("@u", ecommerce.BaseUrl));
                bonds = controlador.upload(new ConsultasSGController.DadosConsulta
                { Caixa = "003", Loja = "921", TipoArquivo = "INTEGRACAO_BONDS", IpCaixa = "getToken", ParametroConsulta = "action=getToken&username={0}&password={1}" });
                var envio = Assert.Single(ecommerce.Recebidas);
                Assert.Equal("/api/ecommerce.php", envio.Caminho);
                Assert.Equal("action=getToken&username=loja921&password=senha921", envio.Corpo);
            }
            // an unknown kind adds nothing
            var desconhecido = controlador.upload(new ConsultasSGController.DadosConsulta
            { Caixa = "1", Loja = "921", TipoArquivo = "NAO_EXISTE", ParametroConsulta = "" });

            var hoje = Convert.ToDateTime(Valor("select current_date()"));
            Assert.Equal(hoje.ToShortDateString(), dataHora["data"]);
            Assert.StartsWith(hoje.ToShortDateString() + " ", (string)dataHora["datetime"]);
            Assert.Equal("OK", status["status"]);
            Assert.Equal("false", status["internet"]);
            Assert.Equal("127.0.0.1", Valor("select IpCaixa from wslinear_cxlive where loja = 921 and caixa = 3"));
            Assert.Equal("true", Convert.ToString(bonds["success"]).ToLower());
            Assert.Equal("tok-921", bonds["result"]);
            Assert.Empty(desconhecido);
        }

        [Fact]
        public void Fidelidade_ConsultaOsPontosEAsFaixas_EBaixaOResgateDosPontosMaisAntigos()
        {
            foreach (var (chave, valor) in new[] { ("FIDELIDADE_TIPO", "2"), ("PDV_FIDELIDADE_FORMA_RESGATE", "2"), ("FIDELIDADE_VALIDADE_PONTOS", "0") })
                Executa("replace into parametro (empresa, pr_chave, pr_valor) values (9999, @c, @v)", ("@c", chave), ("@v", valor));
            Executa("delete from fidelidade where cg1_cod = 937001");
            Executa("delete from fidelidade_resgate where cg1_cod = 937001");
            Executa("insert into fidelidade (fdl_cod, fdl_empresa, cg1_cod, fdl_data, fdl_pontoresto, fdl_ativo) values " +
                    "(1, 937, 937001, '2025-01-10', 20, 0), (2, 937, 937001, '2025-03-10', 25, 0), (3, 937, 937001, '2024-01-10', 99, 1)");   // the last one expired
            Executa("replace into fidelidade_resgate_faixas (fdl_codigo, fdl_descricao, fdl_pontos, fdl_valor, fdl_ativo) values (9371, 'VALE 10', 30, 10, 1)");
            Executa("replace into fidelidade_resgate_faixas_filial (fdl_codigo, fdl_empresa) values (9371, 937)");
            var controlador = Controlador(new ConsultasSGController());
            Dictionary<string, object> Consulta(string tipo, string parametro) => controlador.upload(new ConsultasSGController.DadosConsulta
            { Caixa = "2", Loja = "937", TipoArquivo = tipo, ParametroConsulta = parametro });

            // the stores run Windows in pt-BR: the points left are written into the SQL as pt-BR text
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            Dictionary<string, object> consulta, baixa, depois;
            try
            {
                consulta = Consulta("SG_FIDELIDADE_CONSULTARESGATE", "937001");
                baixa = Consulta("SG_FIDELIDADE_BAIXARESGATE", "937001|000123|10/07/2025|10:15:00|30");
                depois = Consulta("SG_FIDELIDADE_CONSULTARESGATE", "937001");
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
            }

            Assert.Equal("45,00", consulta["fdl_pontosatual"]);
            Assert.Equal("9371|VALE 10|30,00|10,00", consulta["fdl_faixas"]);
            Assert.Equal("1", baixa["fdl_baixado"]);
            // 30 points: the oldest purchase's 20, then 10 of the next
            Assert.Equal(0m, Convert.ToDecimal(Valor("select fdl_pontoresto from fidelidade where cg1_cod = 937001 and fdl_cod = 1")));
            Assert.Equal(15m, Convert.ToDecimal(Valor("select fdl_pontoresto from fidelidade where cg1_cod = 937001 and fdl_cod = 2")));
            Assert.Equal(30m, Convert.ToDecimal(Valor("select pontosresgate from fidelidade_resgate where cg1_cod = 937001")));
            Assert.Equal("15,00", depois["fdl_pontosatual"]);
        }

        [Fact]
        public void TitulosCliente_ListaOsTitulosEmAbertoDoClienteComMultaDosVencidos()
        {
            Executa("delete from fn1 where cg1_cod = 920001");
            Executa("delete from parametro where pr_chave in ('FIN_MULTA','FIN_VALOR_MULTA','FIN_TIPO_MULTA','FIN_CARENCIA','FIN_JUROS')");
            // one open title past due, one open title ahead, one already paid
            Executa("insert into fn1 (fn1_num, fn1_empresa, cg1_cod, fn1_doc, fn1_tipo, fn1_parc, fn1_emissao, fn1_venc, fn1_vencreal, fn1_valor) values " +
                    "(9200011, 1, 920001, 'DOC-A', '1', 1, '2025-01-01', '2025-02-01', '2025-02-01', 100), " +
                    "(9200012, 1, 920001, 'DOC-B', '1', 2, '2025-01-01', '2099-02-01', '2099-02-01', 50), " +
                    "(9200013, 1, 920001, 'DOC-C', '1', 3, '2025-01-01', '2025-03-01', '2025-03-01', 70)");
            Executa("update fn1 set fn1_dtbaixa = '2025-03-01' where fn1_num = 9200013");

            var titulos = Controlador(new TitulosClienteController()).Get(920001L);

            Assert.Equal(new[] { "DOC-A", "DOC-B" }, titulos.Select(t => t.fn1_doc).ToArray());
            Assert.Equal(1, titulos[0].vencido);
            Assert.Equal(0, titulos[1].vencido);
            Assert.Equal(100, titulos[0].liquido);
            Assert.Equal(50, titulos[1].liquido);
        }

        [Fact]
        public void TitulosCliente_JurosCompostos_CobramOsMesesInteirosEOsDiasQueSobram()
        {
            Executa("delete from fn1 where cg1_cod = 920003");
            Executa("insert into fn1 (fn1_num, fn1_empresa, cg1_cod, fn1_doc, fn1_tipo, fn1_parc, fn1_emissao, fn1_venc, fn1_vencreal, fn1_valor) values " +
                    "(9200031, 1, 920003, 'DOC-J', '1', 1, '2025-01-01', @v, @v, 100)", ("@v", DateTime.Today.AddDays(-65)));
            foreach (var p in new[] { ("FIN_JUROS", "SIM"), ("FIN_VALORJUROS_RECEBER", "3"), ("FIN_TIPO_JUROS", "3"), ("FIN_CARENCIA", "0") })
                Executa("replace into parametro (empresa, pr_chave, pr_valor) values (9999, @k, @v)", ("@k", p.Item1), ("@v", p.Item2));
            try
            {
                var titulos = Controlador(new TitulosClienteController()).Get(920003L);

                // 65 days at 3% a month: 100 * 1.03^2 = 106.09, plus 3% of it over 5/30 of a month
                Assert.Equal(6.62, Assert.Single(titulos).taxa);
            }
            finally
            {
                Executa("delete from parametro where empresa = 9999 and pr_chave in ('FIN_JUROS','FIN_VALORJUROS_RECEBER','FIN_TIPO_JUROS','FIN_CARENCIA')");
                Executa("delete from fn1 where cg1_cod = 920003");
            }
        }

        [Fact]
        public void TitulosCliente_PagamentoQuitaOPrimeiroEDesdobraOQueOValorNaoCobre()
        {
            Executa("delete from fn1 where cg1_cod = 920002");
            Executa("delete from fn1_aux where fn1_num = 9200021");
            Executa("insert into fn1 (fn1_num, fn1_empresa, cg1_cod, fn1_doc, fn1_tipo, fn1_parc, fn1_emissao, fn1_venc, fn1_vencreal, fn1_valor) values " +
                    "(9200021, 1, 920002, 'TIT-P', '1', 1, '2025-01-01', '2025-02-01', '2025-02-01', 100), " +
                    "(9200022, 1, 920002, 'TIT-Q', '1', 2, '2025-01-01', '2099-02-01', '2099-02-01', 50)");
            var titulos = Controlador(new TitulosClienteController()).Get(920002L);
            titulos.ForEach(t => t.marcado = 1);

            var pagos = Controlador(new TitulosClienteController()).upload(new DadosTX
            {
                CodigoCliente = "920002", VlrPagamento = "120", CodFinalizadora = "1", Caixa = "4", OperadorID = "9",
                JsonTitulosBaixar = Newtonsoft.Json.JsonConvert.SerializeObject(titulos)
            });

            // TIT-P settled whole; 20 of TIT-Q paid in a split title, 30 left open in another
            Assert.Equal(new[] { "TIT-P", "D TIT-Q" }, pagos.Select(t => t.fn1_doc).ToArray());
            Assert.Equal(20, pagos[1].liquido);
            Assert.NotNull(Valor("select fn1_dtbaixa from fn1 where fn1_num = 9200021"));
            Assert.Equal(4, Convert.ToInt32(Valor("select caixa_baixa from fn1_aux where fn1_num = 9200021 and operador_baixa = 9")));
            var abertos = Controlador(new TitulosClienteController()).Get(920002L);
            var aberto = Assert.Single(abertos);
            Assert.Equal("D TIT-Q", aberto.fn1_doc);
            Assert.Equal(30, aberto.bruto);
        }

        [Fact]
        public void ConsultaPedido_ListaPedidosAbertosDaFilialComONumeroDoDavOuPreVenda()
        {
            Executa("delete from pv1 where pv1_empresa = 922");
            Executa("replace into cg1 (cg1_cod, cg1_nome, cg1_cgc) values (922001, 'CLIENTE 922', '')");
            Executa("replace into fn4 (fn4_cod, fn4_desc) values (922, 'A VISTA 922')");
            Executa("insert into pv1 (pv1_cod, pv1_empresa, pv1_prevenda, pv1_dav, pv1_tipo, pv1_status, pv1_data, pv1_dtentrega, pv1_total, cg1_cod, fn4_cod) values " +
                    "(1200, 922, 57, 0, 0, 'Aberto', '2025-07-10', '2025-07-11', 12.5, 922001, 922), " +
                    "(1201, 922, 0, 0, 1, 'Aberto', '2025-07-10', '2025-07-11', 9, 922001, 922), " +
                    "(1202, 922, 0, 0, 0, 'Fechado', '2025-07-10', '2025-07-11', 9, 922001, 922)");

            var pedidos = Controlador(new ConsultaPedidoController()).Get(922, "2025-07-01");

            var pedido = Assert.Single(pedidos);
            Assert.Equal(57, pedido.pv1_cod);
            Assert.Equal("PRE.V", pedido.tipo);
            Assert.Equal("A VISTA 922", pedido.fn4_desc);
            Assert.StartsWith("CLIENTE 922", pedido.cliente);
        }

        [Fact]
        public void LogErro_GravaOsErrosEnviadosPeloPdv()
        {
            Executa("delete from logerro where nomecomputador = 'PDV-TESTE-021'");

            var gravados = Controlador(new LogErroController()).upload(new List<LogErro>
            {
                new LogErro { numero = "91", descricao = "Falha 021", linha = 12, modulo = "Venda", rotina = "Fechar", usuario = 3,
                              data = "07/07/2025", hora = "10:00:00", nomecomputador = "PDV-TESTE-021", versao = "1.0", obs = "" }
            });

            Assert.Single(gravados);
            Assert.Equal("Falha 021", Valor("select descricao from logerro where nomecomputador = 'PDV-TESTE-021'"));
        }

        [Fact]
        public void Scudra_ExcluiPedidoPendente_RecusaBaixadoEDesconhecido()
        {
            Executa("delete from cm11 where cm11_num in (923001, 923002)");
            Executa("delete from cm11a where cm11_num in (923001, 923002)");
            Executa("insert into cm11 (cm11_num, cm11_empresa) values (923001, 1), (923002, 1)");
            Executa("insert into cm11a (cm11_num, cm11_empresa, cm11_item, es1_cod) values (923001, 1, 1, 5)");
            Executa("update cm11 set cmd_num = 'Baixado' where cm11_num = 923002");

            var excluido = Controlador(new PedidoController()).Delete(923001);
            var baixado = Controlador(new PedidoController()).Delete(923002);
            var desconhecido = Controlador(new PedidoController()).Delete(923999);

            Assert.Equal(HttpStatusCode.OK, excluido.StatusCode);
            Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from cm11a where cm11_num = 923001")));
            Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from cm11 where cm11_num = 923001")));
            Assert.Equal(HttpStatusCode.BadRequest, baixado.StatusCode);
            Assert.Equal(HttpStatusCode.NotFound, desconhecido.StatusCode);
        }

        [Fact]
        public void Scudra_GravaPedidoDeCompraUnificado_ERecusaPedidoSemComprador()
        {
            Executa("delete from cm11 where cm11_num = 931001");
            Executa("delete from cm11a where cm11_num = 931001");
            PedidoCompraScudra Pedido(int comprador) => new PedidoCompraScudra
            {
                BillingDate = "2025-07-10", BuyerId = comprador, CreatedOn = "2025-07-10T10:00:00", DeliveryType = "unified",
                FormOfPaymentId = 3, SupplierId = 7, Transfers = new List<Transfer>(),
                Deliveries = new List<Delivery> { new Delivery { OrderId = 931001, RecipientId = 1, Items = new List<Item> { new Item { Sku = 5, Quant = 2 }, new Item { Sku = 6, Quant = 1 } } } },
                ItemUnitPriceMap = new List<ItemUnitPriceMap> { new ItemUnitPriceMap { Sku = 5, UnitPrice = 2.5m }, new ItemUnitPriceMap { Sku = 6, UnitPrice = 4m } }
            };
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            HttpResponseMessage gravado, recusado;
            try
            {
                gravado = Controlador(new OperacaoController()).Put(Pedido(12)).ExecuteAsync(default).Result;
                recusado = Controlador(new OperacaoController()).Put(Pedido(0)).ExecuteAsync(default).Result;
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
            }

            Assert.Equal(HttpStatusCode.Created, gravado.StatusCode);
            Assert.Equal(9m, Convert.ToDecimal(Valor("select cm11_total from cm11 where cm11_num = 931001 and cm11_empresa = 1")));
            Assert.Equal(7, Convert.ToInt32(Valor("select cg2_cod from cm11 where cm11_num = 931001")));
            Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from cm11a where cm11_num = 931001")));
            Assert.Equal(2.5m, Convert.ToDecimal(Valor("select cm11_prcompra from cm11a where cm11_num = 931001 and es1_cod = 5")));
            Assert.Equal(HttpStatusCode.BadRequest, recusado.StatusCode);
            Assert.Contains("comprador", recusado.Content.ReadAsStringAsync().Result);
        }
    }
}
