using System;
using System.Linq;
using LinearMonitorCommons.Model;
using Xunit;
using Linear.Tests.ZenriVanIntegracoes;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// Monitor jobs run through the dispatcher on seeded stores: the SGWeb purchasing jobs and the
    /// E-Promo resend with login_sgweb pointing at a 127.0.0.1 listener, and ERP maintenance jobs.
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsSGWebTests
    {
        private const string Codigo = "0123456789abcdef0123456789abcdef0961";

        public MonitorJobsSGWebTests()
        {
            Iniciar();
        }

        private static ServidorLocal SGWeb(Func<string, string> resposta = null) => new ServidorLocal(caminho =>
            caminho.EndsWith("token-api") ? "{\"content\":{\"token\":\"tk-961\",\"validoDe\":\"2026-01-01T00:00:00\",\"validoAte\":\"2026-01-02T00:00:00\",\"expiraEm\":60}}" : resposta?.Invoke(caminho) ?? "{}");

        private static void Login(ServidorLocal sgweb, string uso)
        {
            Sql("delete from login_sgweb");
            Sql($"insert into login_sgweb (url_base, usuario, senha, {uso}) values ('{sgweb.BaseUrl}', '{Codigo}', 'senha961', 1)");
            global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
        }

        [Fact]
        public void BloqueioClienteFaltaCompra_BloqueiaSoOClienteSemCompraHaMaisDosDias()
        {
            // Job 10: customers registered before the cut whose last purchase is older than
            // CLI_AUTO_BLOQUEIO_ULTCOMPRA days, or that never bought, get a block record, are made
            // inactive and get one audit entry each.
            var restaurar = Parametro("CLI_AUTO_BLOQUEIO_ULTCOMPRA", "30");
            Sql("delete from cg1 where cg1_cod in (936001, 936002, 936003)");
            Sql("insert into cg1 (cg1_cod, cg1_nome, cg1_ativo, cg1_dtcad, cg1_ultcompra) values (936001, 'SEM COMPRA 936', 0, curdate() - interval 1 year, curdate() - interval 90 day), (936002, 'COMPROU 936', 0, curdate() - interval 1 year, curdate() - interval 5 day), (936003, 'NUNCA COMPROU 936', 0, curdate() - interval 1 year, null)");
            Sql("delete from cg1_bloqueio where cg1_cod in (936001, 936002, 936003)");
            Sql("delete from auditoria where historico like 'Cliente 93600%'");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.BloqueioClienteFaltaCompra>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(1, Convert.ToInt32(Valor("select cg1_ativo from cg1 where cg1_cod = 936001")));
                Assert.Equal(0, Convert.ToInt32(Valor("select cg1_ativo from cg1 where cg1_cod = 936002")));
                Assert.Equal(1, Convert.ToInt32(Valor("select cg1_ativo from cg1 where cg1_cod = 936003")));
                Assert.NotNull(Valor("select motivo from cg1_bloqueio where cg1_cod = 936001"));
                Assert.Equal("Cliente 936001.,Cliente 936003.", Valor("select group_concat(left(historico, 15) order by historico) from auditoria where historico like 'Cliente 93600%'"));
            }
            finally
            {
                restaurar();
                Sql("delete from cg1 where cg1_cod in (936001, 936002, 936003)");
                Sql("delete from cg1_bloqueio where cg1_cod in (936001, 936002, 936003)");
                Sql("delete from auditoria where historico like 'Cliente 93600%'");
            }
        }

        [Fact]
        public void ReenviarVendas_ApagaAVendaEnviadaNoAppEEnviaDeNovo()
        {
            // Job 95: each sale the app took (POST 200) is deleted there and then posted again.
            var hoje = DateTime.Today;
            string mov = $"mov961estoque{hoje:MMyy}", venda = $"log961venda{hoje:MMyy}", fin = $"log961fin{hoje:yyMM}";
            using (var epromo = SGWeb())
            {
                Login(epromo, "usa_epromo");
                Sql("delete from integracao where id_integracao = 2");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado) values (curdate(), 'EPROMO', 961, 2, '{epromo.BaseUrl}', 1)");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (961, 'LOJA 961', 'LOJA 961', '96100000000191')");
                Sql($"create table if not exists {mov} (id int)");
                EsquecerEmpresasComMovimento();
                Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (961001, 'FEIJAO 1KG', '7891000961001')");
                Sql($"drop table if exists {venda}");
                Sql($"create table {venda} (tipo char(1), cupom char(6), data date, caixa char(3), item char(6), codbusca char(14) default '', quant decimal(16,5), prunit decimal(16,2), tributo char(3) default '', desconto decimal(16,5), tpdesc char(1) default '', total decimal(16,5), totdesc decimal(16,2) default 0, codprod int, familia int default 0, departamento int default 0, es1_prcompra decimal(16,5) default 0, es1_prcusto decimal(16,5) default 0, codcli int default 0, margem decimal(16,5) default 0, cmv decimal(16,5) default 0, vendedor smallint default 0, comanda int default 0, operador bigint, hora time, promo int default 0, comissao decimal(16,3) default 0, acrescimo decimal(16,3) default 0, es1_piscofins smallint default 1, reproccanc smallint default 0, mfd smallint default 0, criptografia longtext, codcomposto int default 0, es1_cstpis varchar(3) default '', pis_natreceita varchar(3) default '', consumidor char(14) default '', operador_atualizado tinyint, tipo_promo int default 0, promo_retroativo int default 0, datahoravendaitem datetime, datahoracancelamentoitem datetime, motivodesconto int default 0, estoque_estornado smallint default 0, estoque_baixado smallint default 0)");
                Sql($"insert into {venda} (tipo, cupom, data, caixa, item, quant, prunit, desconto, total, codprod, operador, hora, consumidor) values ('1', '000321', curdate(), '006', '001', 1, 8.00, 0, 8.00, 961001, 7, '11:00:00', '12345678909'), ('1', '000322', curdate(), '006', '001', 2, 8.00, 0, 16.00, 961001, 7, '11:10:00', '98765432100')");
                Sql($"drop table if exists {fin}");
                Sql($"create table {fin} (cupom varchar(6), caixa varchar(3), data date, descricao varchar(20), valorliq decimal(12,2), desconto decimal(12,2))");
                Sql($"insert into {fin} values ('000321', '006', curdate(), 'DINHEIRO', 8.00, 0), ('000322', '006', curdate(), 'DINHEIRO', 16.00, 0)");
                Sql("delete from epromo_logs where loja = 961");
                Sql("insert into epromo_logs (loja, caixa, cupom, data, data_requisicao, hora_requisicao, codigo_retorno, mensagem_erro, possui_erro, cancelamento, reprocessamento, verbo_http, entidade, url, json) " +
                    $"values (961, '006', '000321', curdate(), curdate(), '11:05:00', 200, '{{}}', 0, 0, 0, 'POST', 'ENVIOVENDAS', '{epromo.BaseUrl}vendas/pdv-etl', '{{}}'), " +
                    $"(961, '006', '000322', curdate(), curdate(), '11:15:00', 200, '{{}}', 0, 0, 0, 'POST', 'ENVIOVENDAS', '{epromo.BaseUrl}vendas/pdv-etl', '{{}}')");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.AppPromocao.ReenviarVendas>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var pedidos = epromo.Recebidas.Where(r => r.Caminho.Contains("/vendas/pdv-etl")).ToList();
                    Assert.Equal(new[] { "DELETE", "DELETE", "POST", "POST" }, pedidos.Select(r => r.Metodo));
                    Assert.Equal("/vendas/pdv-etl/empresas/96100000000191/caixa/6/cupom/322", pedidos[1].Caminho);
                    Assert.Equal(new[] { 321, 322 }, pedidos.Skip(2).Select(r => (int)Newtonsoft.Json.Linq.JObject.Parse(r.Corpo)["numeroCupom"]));
                }
                finally
                {
                    Sql($"drop table if exists {venda}");
                    Sql($"drop table if exists {fin}");
                    Sql($"drop table if exists {mov}");
                    EsquecerEmpresasComMovimento();
                    Sql("delete from epromo_logs where loja = 961");
                    Sql("delete from integracao where id_integracao = 2");
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }
            [Fact]
        public void EnviarParceiros_EnviaOClienteDaFilaDePrioridadeEMarcaComoIntegrado()
        {
            // Job 94: a customer with a valid CPF goes to SGWeb as a partner; the platform's id is
            // kept and its priority entry is marked integrated.
            using (var sgweb = SGWeb(caminho => caminho.EndsWith("/cadastros/parceiros") ? "{\"content\":{\"id\":937}}" : null))
            {
                Login(sgweb, "usa_cadastro_parceiros");
                Sql("delete from cg1 where cg1_cod = 937001");
                Sql("insert into cg1 (cg1_cod, cg1_nome, cg1_tipopessoa, cg1_cpf, cg1_ativo2) values (937001, 'CLIENTE 937', 'F', '52998224725', 1)");
                Sql("delete from sgwebprioridades where codclientefornec = 937001");
                Sql("insert into sgwebprioridades (codclientefornec, tipoclientefornec, integrado) values (937001, 'C', 0)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.ParceirosClienteFornecedor.EnviarParceiros>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = sgweb.Recebidas.First(r => r.Caminho.EndsWith("/cadastros/parceiros") && r.Corpo.Contains("52998224725"));
                    Assert.Equal("Bearer tk-961", envio.Autorizacao);
                    Assert.Equal(937L, Convert.ToInt64(Valor("select id_sgweb from parceiros_sgweb_dados where cg1_cod = 937001")));
                    Assert.Equal(1, Convert.ToInt32(Valor("select integrado from sgwebprioridades where codclientefornec = 937001")));
                }
                finally
                {
                    Sql("delete from cg1 where cg1_cod = 937001");
                    Sql("delete from sgwebprioridades where codclientefornec = 937001");
                    Sql("delete from parceiros_sgweb_dados where cg1_cod = 937001");
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }
            [Fact]
        public void CotacaoWeb_EnviaCotacaoPedidoEStatusEMarcaComoIntegrados()
        {
            // Jobs 48, 49 and 50: the quotation queue of store 962 goes to SGWeb (the quotation,
            // then its supplier and item; then its purchase order; then its status), each queue row
            // leaving once sent and the quotation, supplier and item marked integrated (3).
            const string loja = "96200000000191", forn = "96200000000272";
            using (var sgweb = SGWeb())
            {
                Login(sgweb, "usa_cotacao_web");
                var restaurar = Parametro("COTACAO_DIGITACAO_WEB", "1");
                Sql($"replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (962, 'LOJA 962', 'LOJA 962', '{loja}')");
                Sql($"replace into cg2 (cg2_cod, cg2_cgc) values (962, '{forn}')");
                Sql("replace into cotacao (ctc_cod, ctc_empresa) values (962001, 962)");
                Sql("replace into cotacao_forn (ctc_cod, ctc_empresa, cg2_cod, es1_cod) values (962001, 962, 962, 962001)");
                Sql("replace into cotacao_es1 (ctc_cod, ctc_empresa, es1_cod, ctc_empresa2) values (962001, 962, 962001, 962)");
                Sql("delete from cotacao_sgweb where cotacao_empresa = 962");
                Sql("insert into cotacao_sgweb (entidade, cotacao_codigo, cotacao_empresa, operacao, json, mensagem_erro, data_hora_integracao) values " +
                    "('cotacao', 962001, 962, 1, '{\"numero\":962001,\"quantidadeFornecedores\":1,\"quantidadeProdutos\":1}', '', now()), " +
                    $"('fornecedor', 962001, 962, 1, '{{\"cnpj\":\"{forn}\",\"condicaoPagamento\":\"30DD\"}}', '', now()), " +
                    $"('item', 962001, 962, 1, '{{\"cnpjEmpresa\":\"{loja}\",\"codigoInternoProduto\":962001,\"quantidadeSolicitada\":5}}', '', now()), " +
                    $"('pedido_compra', 962001, 962, 1, '{{\"numero\":962777,\"cnpjFornecedor\":\"{forn}\"}}', '', now()), " +
                    "('pedido_compra_item', 962001, 962, 1, '[{\"codigoInternoProduto\":962001,\"quantidade\":5}]', '', now()), " +
                    "('status_cotacao', 962001, 962, 5, '{}', '', now())");
                try
                {
                    foreach (var job in new[] { 48, 49, 50 })
                    {
                        var linha = Executar(job);
                        Assert.False(linha.PossuiErro, linha.MensagemErro);
                    }

                    var caminhos = sgweb.Recebidas.Where(r => !r.Caminho.EndsWith("token-api")).Select(r => r.Metodo + " " + r.Caminho.TrimStart('/')).ToList();
                    Assert.Equal(new[]
                    {
                        $"POST terceiros/cotacoes-etl/empresas/{loja}", $"POST terceiros/cotacoes-etl/empresas/{loja}/cotacoes/962001/fornecedores/incluir",
                        $"POST terceiros/cotacoes-etl/empresas/{loja}/cotacoes/962001/itens/incluir", $"POST terceiros/cotacoes-etl/empresas/{loja}/cotacoes/962001/pedidos",
                        $"POST terceiros/cotacoes-etl/empresas/{loja}/cotacoes/962001/pedidos/962777/itens/incluir", $"PUT terceiros/cotacoes-etl/empresas/{loja}/cotacoes/962001/status/2",
                    }, caminhos);
                    Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from cotacao_sgweb where cotacao_empresa = 962")));
                    Assert.Equal("3 3 3", Valor("select concat(c.integrada, ' ', f.integrada, ' ', i.integrada) from cotacao c join cotacao_forn f using (ctc_cod, ctc_empresa) join cotacao_es1 i using (ctc_cod, ctc_empresa) where ctc_cod = 962001"));
                }
                finally
                {
                    Sql("delete from cotacao_sgweb where cotacao_empresa = 962");
                    Sql("delete from cotacao_es1 where ctc_empresa = 962");
                    Sql("delete from cotacao_forn where ctc_empresa = 962");
                    Sql("delete from cotacao where ctc_empresa = 962");
                    Sql("delete from cg2 where cg2_cod = 962");
                    restaurar();
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }

        [Fact]
        public void CentralNegocios_EnviaCentralEStatusEGravaAQuantidadePedidaPeloAssociado()
        {
            // Jobs 52, 53 and 54: the business centre 963 goes to SGWeb with its associate and
            // item, then its status; then the quantity an associate asked for on SGWeb is stored
            // with the payment condition of its range and the packaging price.
            const string cliente = "96300000000163";
            using (var sgweb = SGWeb(caminho => caminho.EndsWith("nao-integrados")
                ? "{\"content\":{\"items\":[{\"numeroCentral\":963,\"cnpjCliente\":\"" + cliente + "\",\"codigoInternoProduto\":963001,\"quantidadeSolicitada\":4,\"codigoCondicaoPagamento\":\"30\"}],\"pagination\":{\"hasNextPage\":false}}}"
                : null))
            {
                Login(sgweb, "usa_central_de_negocios");
                // The ERP writes decimals as the store's machine does (pt-BR regional settings).
                var cultura = System.Globalization.CultureInfo.CurrentCulture;
                System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
                Sql("delete from cg1 where cg1_cod = 963001");
                Sql($"insert into cg1 (cg1_cod, cg1_nome, cg1_cgc) values (963001, 'ASSOCIADO 963', '{cliente}')");
                Sql("replace into centralnegocios (cen_codigo) values (963)");
                Sql("replace into centralnegocios_clienteacao (cen_codigo, cg1_cod) values (963, 963001)");
                Sql("replace into centralnegocios_itens (cen_codigo, es1_cod, cen_frete, cen_prcompra, cen_convun, cen_direto) values (963, 963001, 1.5, 2.5, 12, 1)");
                Sql("replace into centralnegocios_itens_pgto (cen_codigo, es1_cod, cen_item, cen_qtdmin, cen_qtdmax, fn4_cod) values (963, 963001, 7, 1, 100, 30)");
                Sql("delete from centralnegocios_quant where cen_codigo = 963");
                Sql("delete from centralnegocios_sgweb where central_negocios_codigo = 963");
                Sql("insert into centralnegocios_sgweb (entidade, central_negocios_codigo, operacao, json, mensagem_erro, data_hora_integracao) values " +
                    "('central', 963, 1, '{\"numero\":963}', '', now()), " +
                    $"('associado', 963, 1, '[\"{cliente}\"]', '', now()), " +
                    "('item', 963, 1, '{\"codigoInternoProduto\":963001}', '', now()), " +
                    "('status_central', 963, 5, '{}', '', now())");
                try
                {
                    foreach (var job in new[] { 52, 53, 54 })
                    {
                        var linha = Executar(job);
                        Assert.False(linha.PossuiErro, linha.MensagemErro);
                    }

                    var caminhos = sgweb.Recebidas.Where(r => !r.Caminho.EndsWith("token-api")).Select(r => r.Metodo + " " + r.Caminho.TrimStart('/')).ToList();
                    Assert.Equal(new[]
                    {
                        "POST terceiros/central-etl/", "POST terceiros/central-etl/963/clientes/incluir", "POST terceiros/central-etl/963/itens/incluir",
                        "PUT terceiros/central-etl/963/status/2", "GET terceiros/central-etl/lancamentos/status/nao-integrados?IndexFrom=0&PageIndex=0&PageSize=10",
                        "PUT terceiros/central-etl/lancamentos/status/integrados",
                    }, caminhos);
                    Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from centralnegocios_sgweb where central_negocios_codigo = 963")));
                    Assert.Equal("3 3 3 3", Valor("select concat(c.integrada, ' ', a.integrada, ' ', i.integrada, ' ', p.integrada) from centralnegocios c join centralnegocios_clienteacao a using (cen_codigo) join centralnegocios_itens i using (cen_codigo) join centralnegocios_itens_pgto p using (cen_codigo) where cen_codigo = 963"));
                    Assert.Equal("963001 4.0000 30.0000 120.0000 1 30 7", Valor("select concat_ws(' ', cg1_cod, cen_quant, cen_valor, cen_valortotal, cen_retirada, fn4_cod, item_fn4) from centralnegocios_quant where cen_codigo = 963 and es1_cod = 963001"));
                }
                finally
                {
                    Sql("delete from centralnegocios_sgweb where central_negocios_codigo = 963");
                    Sql("delete from centralnegocios_quant where cen_codigo = 963");
                    Sql("delete from centralnegocios_itens_pgto where cen_codigo = 963");
                    Sql("delete from centralnegocios_itens where cen_codigo = 963");
                    Sql("delete from centralnegocios_clienteacao where cen_codigo = 963");
                    Sql("delete from centralnegocios where cen_codigo = 963");
                    Sql("delete from cg1 where cg1_cod = 963001");
                    System.Globalization.CultureInfo.CurrentCulture = cultura;
                    Sql("delete from login_sgweb");
                    global::MideZo.Model.SGWeb.Autenticacao.Token.Chave = null;
                }
            }
        }
            [Fact]
        public void SincronizaLogCfe_ComoAutomaticoAchaANotaDoMesSemLinhaNoLogDaLoja()
        {
            // Job 70 runs the maintenance as an automatic run (iTipoProc 1): routine 6 finds this
            // month's note of store 964 that has no row in the store's log and records it.
            string arqs = $"wslinear{DateTime.Today:MMyy}_arqs", logCfe = $"log964cfe{DateTime.Today:yyMM}";
            var restaurar = WSLinearHabilitado();
            Sql("insert into wslinear_configuracoes (base_url, habilitado, proc_habilitados) values ('http://127.0.0.1:1/964', 1, '6')");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_uf) values (964, 'LOJA 964', 'LOJA 964', 'SP')");
            Sql("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (964, 1, 3, 0)");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, 964, logCfe);
            Sql($"delete from {arqs} where loja = 964");
            Sql($"insert into {arqs} (loja, caixa, serie, num_nfce, chaveNFe, data, tipo_arq, status_arq, wscstat, rv) values (964, 1, 1, 964100, 'CHAVE964', curdate(), '1', '1', 301, 0)");
            Sql("delete from wslinear_processamento where loja = 964");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.SincronizaLogCfe>();

                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from wslinear_processamento where loja = 964 and num_nfce = 964100")));
            }
            finally
            {
                restaurar();
                Sql("delete from wslinear_configuracoes where base_url = 'http://127.0.0.1:1/964'");
                Sql($"delete from {arqs} where loja = 964");
                Sql($"drop table if exists {logCfe}");
                Sql("delete from wslinear_processamento where loja = 964");
                Sql("delete from cadecf where filial = 964");
                Sql("delete from empresa where emp_codigo = 964");
            }
        }
            [Fact]
        public void ProcessarRegistrosRetroativos_RefazAsPendentesDoMesDeCadaLoja()
        {
            // Job 85 goes through the last six months for every store: this month's note left
            // pending (status 9) in each of stores 965 and 966 is processed again.
            string arqs = $"wslinear{DateTime.Today:MMyy}_arqs";
            var restaurar = WSLinearHabilitado();
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_uf) values (965, 'LOJA 965', 'LOJA 965', 'SP'), (966, 'LOJA 966', 'LOJA 966', 'SP')");
            Sql("replace into cadecf (filial, caixa, tipo, ecf_cessado) values (965, 1, 3, 0), (966, 1, 3, 0)");
            new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
            Sql($"delete from {arqs} where loja in (965, 966)");
            Sql($"insert into {arqs} (loja, caixa, serie, num_nfce, chaveNFe, data, tipo_arq, status_arq, wscstat, rv) values (965, 1, 1, 965100, 'CHAVE965', curdate(), '3', '9', 0, 0), (966, 1, 1, 966100, 'CHAVE966', curdate(), '3', '9', 0, 0)");
            Sql("delete from wslinear_processamento where loja in (965, 966)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.ProcessarRegistrosRetroativos>();

                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("965,966", Valor("select group_concat(distinct loja order by loja) from wslinear_processamento where loja in (965, 966)"));
            }
            finally
            {
                restaurar();
                Sql($"delete from {arqs} where loja in (965, 966)");
                Sql("delete from wslinear_processamento where loja in (965, 966)");
                Sql("delete from cadecf where filial in (965, 966)");
                Sql("delete from empresa where emp_codigo in (965, 966)");
            }
        }
    }
}
