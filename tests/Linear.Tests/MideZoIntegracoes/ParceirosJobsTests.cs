using System;
using System.Linq;
using LinearMonitorCommons.Model;
using Xunit;
using Linear.Tests.ZenriVanIntegracoes;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The monitor's MercaFacil and Scanntech jobs and the CCB order import through the dispatcher
    /// path, on seeded rows of their own, with the partner on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class ParceirosJobsTests
    {
        public ParceirosJobsTests()
        {
            Iniciar();
        }

        private static void MercaFacil(int filial, string url) =>
            Sql($"replace into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, token, versao) values (curdate(), 'MERCAFACIL', {filial}, 10, '{url}', 1, 'tk-{filial}', '2.2')");

        [Fact]
        public void MercaFacil_ExportaProdutos_EnviaOsProdutosAlteradosComAUnidadeDeVenda()
        {
            // Job 89: after a first export, the products changed or registered since the control
            // date go to the products route, with the barcode's unit of sale.
            using (var api = new ServidorLocal(c => "{\"success\":true}"))
            {
                Sql("delete from integracao where id_integracao = 10");
                MercaFacil(951, api.BaseUrl);
                Sql("replace into es1p (es1_cod, es1_desc) values (951001, 'QUEIJO 951')");
                Sql("delete from es1 where es1_cod = 951001");
                Sql("insert into es1 (es1_cod, es1_empresa, es1_prvarejo, es1_prcusto, es1_ativo, es1_pdv, es1_dtcad) values (951001, 951, 39.9, 20, 1, 1, curdate())");
                Sql("replace into es1a (es1_codbarra, es1_cod, es1_umvenda) values ('2951001', 951001, 'KG')");
                Sql("create table if not exists mercafacil_controle_produtos (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("replace into mercafacil_controle_produtos (filial, data_ultima_exportacao) values (951, date_sub(now(), interval 1 day))");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.MercaFacil.ExportaProdutos>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = api.Recebidas.Single(r => r.Caminho == "/api/v2/products");
                    Assert.Contains("QUEIJO 951", envio.Corpo);
                    Assert.Contains("\"unit_type\":\"KG\"", envio.Corpo);
                }
                finally
                {
                    Sql("delete from integracao where filial = 951");
                    Sql("delete from es1 where es1_cod = 951001");
                    Sql("delete from es1a where es1_cod = 951001");
                }
            }
        }

        [Fact]
        public void MercaFacil_VendasEmLoteENaoEnviadas_FalhamQuandoAExportacaoFalha()
        {
            // Jobs 100 and 113 wait for their export: a store whose sales log cannot be read (it
            // lacks the sale columns) fails the run instead of being reported as exported.
            string venda = $"log952venda{DateTime.Now:MMyy}";
            using (var api = new ServidorLocal(c => "{\"success\":true}"))
            {
                Sql("delete from integracao where id_integracao = 10");
                MercaFacil(952, api.BaseUrl);
                Sql("create table if not exists mercafacil_controle_cupons (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("replace into mercafacil_controle_cupons (filial, data_ultima_exportacao) values (952, date_sub(now(), interval 1 hour))");
                Sql($"drop table if exists {venda}");
                Sql($"create table {venda} (cupom varchar(6))");
                try
                {
                    var lote = Executar<global::MideZo.Modules.Processamentos.MercaFacil.ExportaVendasRealizadasLotes>();
                    Assert.True(lote.PossuiErro);
                    var naoEnviadas = Executar<global::MideZo.Modules.Processamentos.MercaFacil.ExportaVendasNaoEnviadas>();
                    Assert.True(naoEnviadas.PossuiErro);
                }
                finally
                {
                    Sql("delete from integracao where filial = 952");
                    Sql("delete from mercafacil_controle_cupons where filial = 952");
                    Sql($"drop table if exists {venda}");
                }
            }
        }

        [Fact]
        public void ImportacaoCCB_SemCondicaoCadastrada_UsaACondicaoPadrao()
        {
            // Job 116: a payment condition no fn4_cond matches takes the default condition.
            string pasta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ccb953_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(pasta);
            System.IO.File.WriteAllText(System.IO.Path.Combine(pasta, "pedido953.xml"),
                "<pedido><CNPJ>95300000000142</CNPJ><IDEMPRESA>953</IDEMPRESA><cPed>P953</cPed><dEmit>2026-01-10</dEmit><cPagto>SEM953</cPagto>" +
                "<det><prod><cEAN>7891000953001</cEAN><qPed>2</qPed><vUnit>5</vUnit><xProd>FEIJAO 953</xProd></prod></det></pedido>");
            if (!BaseModel.TabelaExiste("importacaoccb")) global::MideZo.Migration.Executar();
            // The job keeps the parameters it read in its process cache: read them again.
            dynamic cache = typeof(global::MideZo.Modules.Processamentos.Importacoes.ImportacaoCCBXml).GetField("cachParametros", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
            cache.Remove("cachParametros", null);
            var restaurar = Parametro("PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB", "953");
            Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (953, 'PC_CAMINHO_XML_IMPORTACAO_CCB', '{pasta}'), (953, 'PC_COMPRADOR_IMPORTACAO_CCB', '953')");
            Sql("replace into cg2 (cg2_cod, cg2_cgc) values (953, '95300000000142')");
            Sql("replace into cg9 (cg9_cod, cg9_nome, cg9_ativo) values (953, 'COMPRADOR 953', 0)");
            Sql("replace into fn4 (fn4_cod, fn4_desc, fn4_cond, fn4_ativo) values (953, 'A VISTA', 'AV953', 1)");
            Sql("delete from es1 where es1_cod = 953001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_um) values (953001, 953, 1, 'UN')");
            Sql("replace into es1a (es1_codbarra, es1_cod) values ('7891000953001', 953001)");
            Sql("delete from cm11 where cm11_empresa = 953");
            Sql("delete from importacaoccb where filial = 953");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Importacoes.ImportacaoCCBXml>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(953L, Convert.ToInt64(Valor("select fn4_cod from cm11 where cm11_empresa = 953")));
                Assert.True(System.IO.File.Exists(System.IO.Path.Combine(pasta, "Processados", "pedido953.xml")));
            }
            finally
            {
                restaurar();
                Sql("delete from parametro where empresa = 953");
                Sql("delete from cm11 where cm11_empresa = 953");
                Sql("delete from cm11a where cm11_empresa = 953");
                Sql("delete from importacaoccb where filial = 953");
                Sql("delete from es1 where es1_cod = 953001");
                Sql("delete from es1a where es1_cod = 953001");
                cache.Remove("cachParametros", null);
                System.IO.Directory.Delete(pasta, true);
            }
        }
        private static void Scanntech(string url, string usuario) =>
            Sql($"insert into scanntech_config (codigo_empresa, usuario, senha, usuario_stock, senha_stock, base_url, versao_api, quantidade_vendas, quantidade_tentativas_vendas, limite_dias_envio, estoque_habilitado, api_precos_habilitado, log_envio) values (77, '{usuario}', 'pwd', '{usuario}', 'pwd', '{url.TrimEnd('/')}', 'v3.0', 10, 3, 7, 1, 1, 0)");

        [Fact]
        public void Scanntech_VendasEFechamentos_EnviamAsVendasEOFechamentoDeCadaCaixa()
        {
            // Jobs 21 and 22: yesterday's receipts of three tills go one by one to the sales
            // route, then each till's daily closing to the closings route.
            if (!BaseModel.TabelaExiste("scanntech_fechamentos")) global::MideZo.Migration.Executar();
            var ontem = DateTime.Today.AddDays(-1);
            string venda = $"log958venda{ontem:MMyy}", fin = $"log958fin{ontem:yyMM}";
            using (var scanntech = new ServidorLocal(c => "{}"))
            {
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'SCANNTECH_HABILITADO', '1')");
                Sql("delete from scanntech_config");
                Scanntech(scanntech.BaseUrl, "usr958");
                Sql("replace into scanntech_locais (emp_codigo, codigo_local_scanntech, ativo) values (958, 958, 1)");
                Sql("replace into es1p (es1_cod, es1_desc) values (958001, 'CAFE 958')");
                Sql("delete from es1 where es1_cod = 958001");
                Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_ativo, es1_prvarejo) values (958001, 958, 'UN', 1, 9.9)");
                Sql("replace into finalizadoras (codigo, empresa, codMPSATNFCe, nome) values (958, 958, 1, 'DINHEIRO')");
                Sql($"drop table if exists {venda}, {fin}");
                Sql($"create table {venda} (cupom varchar(6), caixa varchar(3), data date, hora time, item int, codprod bigint, codbusca varchar(20), quant decimal(10,3), prunit decimal(10,2), total decimal(10,2), desconto decimal(10,2) default 0, acrescimo decimal(10,2) default 0, promo int default 0, tipo int, tipo_promo int default 0, promo_retroativo bigint default 0)");
                Sql($"create table {fin} (cupom varchar(6), caixa varchar(3), data date, codigo int, valor decimal(10,2), valorliq decimal(10,2))");
                Sql("delete from scanntech_venda_logs where loja = '958'");
                Sql("delete from scanntech_fechamentos where filial = 958");
                foreach (var caixa in new[] { "001", "002", "003" })
                {
                    Sql($"insert into {venda} (cupom, caixa, data, hora, item, codprod, codbusca, quant, prunit, total, tipo) values ('000081', '{caixa}', '{ontem:yyyy-MM-dd}', '10:00:00', 1, 958001, '7891000958001', 1, 9.9, 9.9, 1)");
                    Sql($"insert into {fin} values ('000081', '{caixa}', '{ontem:yyyy-MM-dd}', 958, 9.9, 9.9)");
                    Sql($"insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, fechamento_diario_transmitido, jsonvenda) values ('000081', '{ontem:yyyy-MM-dd}', '{caixa}', '958', 0, 0, '')");
                }
                try
                {
                    var vendas = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechTransmitirVendas>();
                    Assert.False(vendas.PossuiErro, vendas.MensagemErro);
                    Assert.Equal(3, scanntech.Recebidas.Count(r => r.Caminho.EndsWith("/movimientos")));
                    Assert.Equal(3L, Convert.ToInt64(Valor("select count(*) from scanntech_venda_logs where loja = '958' and venda_transmitida = 1")));

                    var fechamentos = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechTransmitirFechamentos>();
                    Assert.False(fechamentos.PossuiErro, fechamentos.MensagemErro);
                    Assert.Equal(3, scanntech.Recebidas.Count(r => r.Caminho.EndsWith("/cierresDiarios")));
                    Assert.Equal(3L, Convert.ToInt64(Valor("select count(*) from scanntech_venda_logs where loja = '958' and fechamento_diario_transmitido = 1")));
                }
                finally
                {
                    Sql($"drop table if exists {venda}, {fin}");
                    Sql("delete from scanntech_venda_logs where loja = '958'");
                    Sql("delete from scanntech_fechamentos where filial = 958");
                    Sql("delete from scanntech_locais where emp_codigo = 958");
                    Sql("delete from scanntech_config");
                    Sql("delete from es1 where es1_cod = 958001");
                }
            }
        }

        [Fact]
        public void Scanntech_PrecosPorRegiao_GravaAsLojasDoMercadoEAsDuasPaginasDePrecos()
        {
            // Job 140: the market's stores (by CNPJ) and each page of its prices, the first page
            // pointing at the second by its cursor.
            int paginas = 0;
            const string preco = "{{\"marketId\":\"M954\",\"barcode\":\"{0}\",\"description\":\"ARROZ 954\",\"stats\":{{\"priceAvg\":10.5,\"priceMedian\":10,\"priceMin\":9,\"priceMax\":12,\"priceMode\":10,\"quantityAvg\":3}}}}";
            using (var scanntech = new ServidorLocal(c =>
                c.EndsWith("/market") ? "[{\"marketId\":\"M954\",\"stores\":[{\"companyId\":77,\"storeId\":954,\"gid\":\"g954\",\"tin\":\"95400000000191\"}]}]" :
                ++paginas == 1 ? "{\"prices\":[" + string.Format(preco, "7891000954001") + "],\"nextCursor\":\"c2\"}" : "{\"prices\":[" + string.Format(preco, "7891000954002") + "]}"))
            {
                Sql("delete from scanntech_config");
                Scanntech(scanntech.BaseUrl, "usr954");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (954, 'LOJA 954', 'LOJA 954', '95400000000191')");
                Sql("update monitor_processamentos set habilitado = 1, data_hora_ultima_execucao = null where id_processamento = 140");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechPrecosPorRegiao>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Contains(scanntech.Recebidas, r => r.Caminho.EndsWith("/prices?limit=100&cursor=c2"));
                    Assert.Equal(954L, Convert.ToInt64(Valor("select emp_cod from scanntech_regiao_lojas where market_id = 'M954'")));
                    Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from scanntech_precos_regiao p join scanntech_regiao_lojas l on l.id = p.id_regiao_loja where l.market_id = 'M954'")));
                }
                finally
                {
                    Sql("delete from scanntech_config");
                }
            }
        }

        [Fact]
        public void Scanntech_Stock_EnviaODepositoEOEstoqueDeCadaLoja()
        {
            // Job 115: each active store's deposit, products, packagings and yesterday's stock;
            // three stores make three deposit requests in a row.
            if (!BaseModel.TabelaExiste("scanntech_depositos")) global::MideZo.Migration.Executar();
            var ontem = DateTime.Today.AddDays(-1);
            string diario = $"diario{ontem:MMyy}";
            using (var scanntech = new ServidorLocal(c => "{}"))
            {
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'SCANNTECH_HABILITADO', '1')");
                Sql("delete from scanntech_config");
                Scanntech(scanntech.BaseUrl, "usr955");
                // The month's stock table as the daily stock closing (job 83) makes it.
                typeof(global::MideZo.Modules.Processamentos.Fechamento.ProcessarRegistroEstoque).GetMethod("CriarTabelaDiario", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).Invoke(null, new object[] { diario });
                foreach (var loja in new[] { 955, 956, 957 })
                {
                    Sql($"replace into scanntech_locais (emp_codigo, codigo_local_scanntech, ativo) values ({loja}, {loja}, 1)");
                    Sql($"replace into st_almoxarifado (tab_cod, tab_desc) values ({loja}, 'DEPOSITO {loja}')");
                    Sql($"delete from scanntech_depositos where es1_empresa = {loja}");
                    Sql($"delete from scanntech_estoques where es1_empresa = {loja}");
                    Sql($"delete from es1 where es1_cod = {loja}001");
                    Sql($"insert into es1 (es1_cod, es1_empresa, es1_um, es1_ativo) values ({loja}001, {loja}, 'UN', 1)");
                    Sql($"replace into es1p (es1_cod, es1_desc, es1_codbarra) values ({loja}001, 'OLEO {loja}', '7891000{loja}001')");
                    Sql($"replace into es1a (es1_codbarra, es1_cod, es1_qtvenda, es1_descembalagem, es1a_ativo) values ('7891000{loja}001', {loja}001, 1, 'UN', 1)");
                    Sql($"delete from {diario} where es1_empresa = {loja}");
                    Sql($"insert into {diario} (es1_cod, es1_empresa, data, es2_qatu) values ({loja}001, {loja}, '{ontem:yyyy-MM-dd}', 5)");
                }
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechStock>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Equal(3, scanntech.Recebidas.Count(r => r.Caminho.EndsWith("/store-warehouses")));
                    Assert.Equal(3L, Convert.ToInt64(Valor("select count(*) from scanntech_depositos where es1_empresa in (955, 956, 957)")));
                    Assert.Equal(3L, Convert.ToInt64(Valor($"select count(*) from scanntech_estoques where es1_empresa in (955, 956, 957) and data = '{ontem:yyyy-MM-dd}'")));
                }
                finally
                {
                    Sql("delete from scanntech_locais where emp_codigo in (955, 956, 957)");
                    Sql("delete from scanntech_config");
                    Sql($"delete from {diario} where es1_empresa in (955, 956, 957)");
                    Sql("delete from es1 where es1_cod in (955001, 956001, 957001)");
                }
            }
        }
    }
}
