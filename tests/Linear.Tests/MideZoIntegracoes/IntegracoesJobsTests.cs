using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Xunit;
using Linear.Tests.ZenriVanIntegracoes;
using MideZo.Model.Scanntech;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZoIntegracoes
{
    /// <summary>
    /// The monitor's integration jobs through the dispatcher path (FabricaProcessamento.TentarInstanciar,
    /// then BaseProcessamento.Executar on the monitor_processamentos row), on seeded rows of their
    /// own, with the outside API on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class IntegracoesJobsTests
    {
        public IntegracoesJobsTests()
        {
            Iniciar();
        }

        /// <summary>The registration is read once per process (Integracao's cached instance): read it again.</summary>
        private static void RelerCadastro(string campo, global::MideZo.Model.Integracao.IdIntegracao id) =>
            typeof(global::MideZo.Model.Integracao).GetField(campo, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
                .SetValue(null, new global::MideZo.Model.Integracao(id));

        /// <summary>The job's own tables are made by the monitor's migration, run at its start.</summary>
        private static void Migrar(string tabela)
        {
            if (!BaseModel.TabelaExiste(tabela)) global::MideZo.Migration.Executar();
        }

        private static long Contar(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conexao))
            {
                Assert.True(reader.Read());
                return Convert.ToInt64(reader.GetValue(0));
            }
        }

        [Fact]
        public void SiteMercado_ExportarProdutos_EnviaOProdutoDaFilaComTokenETiraDaFila()
        {
            using (var api = new ServidorLocal(caminho =>
                caminho.EndsWith("oauth/token") ? "{\"access_token\":\"tk-sm\",\"expires_in\":7200}" :
                caminho.EndsWith("loja") ? "[{\"id\":4321,\"cnpj\":\"91700000000191\"}]" : "{}"))
            {
                Sql("delete from integracao where id_integracao = 5");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret) values (curdate(), 'SITEMERCADO', 917, 5, '{api.BaseUrl}', 1, 'cli-917', 'seg-917')");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (917, 'LOJA 917', 'LOJA 917', '91700000000191')");
                Sql("replace into st_familia (tab_cod, tab_desc) values (917, 'MERCEARIA')");
                Sql("replace into st_departamento (tab_cod, tab_desc) values (917, 'MATINAIS')");
                Sql("replace into st_secao (tab_cod, tab_desc) values (917, 'CAFES')");
                Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra, es1_familia, es1_departamento, es1_secao) values (917001, 'CAFE TORRADO 500G', '7891000917001', 917, 917, 917)");
                Sql("delete from es1 where es1_cod = 917001");
                Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_prvarejo, es2_qatu, es1_ativo, es1_lojavirtual) values (917001, 917, 'UN', 19.90, 12, 1, 1)");
                Sql("delete from integracao_sitemercado_produtointegracao where es1_empresa = 917");
                Sql("insert into integracao_sitemercado_produtointegracao (es1_cod, es1_empresa) values (917001, 917)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SiteMercado.ExportarProdutos>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("produtointegracao"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Equal("Bearer tk-sm", envio.Autorizacao);
                    Assert.Contains("CAFE TORRADO 500G", envio.Corpo);
                    Assert.Contains("4321", envio.Corpo);
                    Assert.Equal(0, Contar("select count(*) from integracao_sitemercado_produtointegracao where es1_empresa = 917"));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 5");
                }
            }
        }

        [Fact]
        public void Scudra_ExportaCadastro_EnviaAFilaDeProdutosComTokenEApagaAsLinhasEnviadas()
        {
            Migrar("scudra_logs");
            using (var scudra = new ServidorLocal(caminho =>
                caminho.EndsWith("v1/auth") ? "{\"token\":\"tk-scudra\",\"expires_in\":7200}" : "{}"))
            {
                Sql("delete from integracao where id_integracao = 8");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd) values (curdate(), 'SCUDRA', 919, 8, '{scudra.BaseUrl}', 1, 'loja919', 'senha919')");
                RelerCadastro("integracaoScudra", global::MideZo.Model.Integracao.IdIntegracao.SCUDRA);
                Sql("delete from scudra_logs where entidade_empresa = 919");
                Sql("insert into scudra_logs (operacao, entidade_codigo, entidade_empresa, json, entidade) values (1, 919001, 919, '{\"code\":\"919001\",\"name\":\"FEIJAO 1KG\"}', 1)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scudra.ExportaCadastro>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = scudra.Recebidas.Single(r => r.Corpo.Contains("FEIJAO 1KG"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Equal("/v1/items", envio.Caminho);
                    Assert.Equal("Bearer tk-scudra", envio.Autorizacao);
                    Assert.Equal(0, Contar("select count(*) from scudra_logs where entidade_empresa = 919"));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 8");
                }
            }
        }

        [Fact]
        public void Scanntech_ConsultaReenvio_MarcaAsVendasPedidasParaReenvio()
        {
            Migrar("scanntech_fechamentos");
            using (var scanntech = new ServidorLocal(caminho =>
                caminho.EndsWith("/locales/920/solicitudes/movimientos") ? "[{\"fecha\":\"2026-01-10\",\"codigoCaja\":1,\"tipo\":\"MOVIMIENTOS\"}]" : "[]"))
            {
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'SCANNTECH_HABILITADO', '1')");
                Sql("delete from scanntech_config");
                Sql($"insert into scanntech_config (codigo_empresa, usuario, senha, base_url, versao_api) values (77, 'usr920', 'pwd920', '{scanntech.BaseUrl.TrimEnd('/')}', 'v3.0')");
                Sql("replace into scanntech_locais (emp_codigo, codigo_local_scanntech, ativo) values (920, 920, 1)");
                Sql("delete from scanntech_venda_logs where loja = '920'");
                Sql("insert into scanntech_venda_logs (cupom, data, caixa, loja, venda_transmitida, fechamento_diario_transmitido, jsonvenda) values ('920001', '2026-01-10', '001', '920', 1, 1, '{}'), ('920002', '2026-01-10', '002', '920', 1, 1, '{}')");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechConsultaReenvio>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var consulta = scanntech.Recebidas.First(r => r.Caminho.EndsWith("movimientos"));
                    Assert.Equal("/api-minoristas/api/v2/minoristas/77/locales/920/solicitudes/movimientos", consulta.Caminho);
                    Assert.Equal("Basic " + Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("usr920:pwd920")), consulta.Autorizacao);
                    // Only the register the partner asked for goes back to the sending queue.
                    Assert.Equal(1, Contar("select count(*) from scanntech_venda_logs where loja = '920' and caixa = '001' and venda_transmitida = 0 and fechamento_diario_transmitido = 0"));
                    Assert.Equal(1, Contar("select count(*) from scanntech_venda_logs where loja = '920' and caixa = '002' and venda_transmitida = 1"));
                }
                finally
                {
                    Sql("delete from scanntech_locais where emp_codigo = 920");
                    Sql("delete from scanntech_config");
                }
            }
        }

        [Fact]
        public void Scanntech_BaixarPromocoes_DesativaAsPromocoesRecusadas()
        {
            // Job 20 asks each location for its accepted, rejected and pending promotions, in that
            // order; the store's promotions the partner rejected are switched off, the others stay.
            int chamadas = 0;
            using (var scanntech = new ServidorLocal(caminho => caminho.Contains("/locales/965/") && ++chamadas == 2
                ? "{\"total\":2,\"results\":[{\"id\":96501,\"tipo\":\"PRECIO_FIJO\"},{\"id\":96502,\"tipo\":\"LLEVA_PAGA\"}]}"
                : "{\"total\":0,\"results\":[]}"))
            {
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'SCANNTECH_HABILITADO', '1')");
                Sql("delete from scanntech_config");
                Sql($"insert into scanntech_config (codigo_empresa, usuario, senha, base_url, versao_api) values (77, 'usr965', 'pwd965', '{scanntech.BaseUrl.TrimEnd('/')}', 'v3.0')");
                Sql("replace into scanntech_locais (emp_codigo, codigo_local_scanntech, ativo) values (965, 965, 1)");
                Sql("delete from promocao where empresa = 965");
                Sql("insert into promocao (codigo, empresa, descricao, id_promocao_scanntech, ativo) values (9650, 965, 'PROMO A', 96501, 1), (9651, 965, 'PROMO B', 96502, 1), (9652, 965, 'PROMO C', 96503, 1)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Scanntech.ScanntechBaixarPromocoes>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Contains(scanntech.Recebidas, r => r.Caminho.EndsWith("/locales/965/promociones?estado=RECHAZADA"));
                    Assert.Equal(2, Contar("select count(*) from promocao where empresa = 965 and ativo = 0 and codigo in (9650, 9651)"));
                    Assert.Equal(1, Contar("select count(*) from promocao where empresa = 965 and ativo = 1 and codigo = 9652"));
                }
                finally
                {
                    Sql("delete from scanntech_locais where emp_codigo = 965");
                    Sql("delete from scanntech_config");
                    Sql("delete from promocao where empresa = 965");
                }
            }
        }

        [Fact]
        public void Scanntech_PromocaoDescontoFixoLevandoDois_GuardaOProprioTipo()
        {
            // A fixed-discount promotion whose condition takes 2 units, with no quantity to pay,
            // keeps its own type (1, DESCUENTO_FIJO) as its items do, not the take-pay tipo 4.
            Sql("replace into es1p (es1_cod, es1_desc, es1_codbarra) values (9675, 'PROMO 9675', '7891000009675')");
            Sql("replace into es1a (es1_cod, es1_codbarra) values (9675, '7891000009675')");
            Sql("delete from promocao where empresa = 9675");
            try
            {
                var condicao = new ScanntechPromocaoItem { Quantidade = 2, Produtos = new System.Collections.Generic.List<ScanntechPromocaoProduto> { new ScanntechPromocaoProduto { CodigoBarra = "7891000009675" } } };
                new global::MideZo.Model.Promocao(new ScanntechPromocao
                {
                    EmpresaCodigo = 9675, IdPromocao = 9675, Descricao = "LEVE 2", Tipo = "DESCUENTO_FIJO", InicioVigencia = "2026-01-01", FimVigencia = "2026-12-31",
                    Detalhes = new ScanntechPromocaoDetalhes { Desconto = 5, Condicoes = new ListaItems { items = new System.Collections.Generic.List<ScanntechPromocaoItem> { condicao } } }
                }).Gravar();
                Assert.Equal("1 DESCUENTO_FIJO", Valor("select concat(tipo, ' ', scanntech_tipo) from promocao where empresa = 9675"));
            }
            finally
            {
                Sql("delete from promocao where empresa = 9675");
                Sql("delete from promocao_itens where empresa = 9675");
                Sql("delete from auditoria where empresa = 9675");
                Sql("delete from es1a where es1_cod = 9675");
                Sql("delete from es1p where es1_cod = 9675");
            }
        }

        [Fact]
        public void SGWeb_AtualizarPrecoCotacao_GravaOPrecoDoFornecedorComAcrescimoEDevolveOsItensIntegrados()
        {
            int consultas = 0;
            const string item = "{\"cnpjEmpresa\":\"92100000000191\",\"numeroCotacao\":921001,\"cnpjFornecedor\":\"92199999000199\",\"codigoInternoProduto\":921500,\"preco\":10.00,\"quantidadeEmbalagem\":6,\"observacao\":\"PRAZO 28\"}";
            using (var sgweb = new ServidorLocal(caminho =>
                caminho.EndsWith("token-api") ? "{\"content\":{\"token\":\"tk-sgweb\",\"validoDe\":\"2026-01-01T00:00:00\",\"validoAte\":\"2026-01-02T00:00:00\",\"expiraEm\":60}}" :
                caminho.EndsWith("nao-integrado") ? (++consultas == 1 ? "{\"content\":{\"items\":[" + item + "],\"pagination\":{}}}" : "{\"content\":{\"items\":[],\"pagination\":{}}}") : "{}"))
            {
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'COTACAO_DIGITACAO_WEB', '1')");
                Sql("delete from login_sgweb");
                Sql($"insert into login_sgweb (url_base, usuario, senha, usa_cotacao_web, dias_atualiza_preco) values ('{sgweb.BaseUrl}', '0123456789abcdef0123456789abcdef0123921', 'senha921', 1, 7)");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (921, 'LOJA 921', 'LOJA 921', '92100000000191')");
                Sql("replace into cg2 (cg2_cod, cg2_cgc, cg2_acrescimocotacao) values (921, '92199999000199', 10)");
                Sql("replace into cotacao (ctc_cod, ctc_empresa, ctc_dtfim, status, integrada) values (921001, 921, date_add(curdate(), interval 5 day), 0, 3)");
                Sql("replace into cotacao_forn (ctc_cod, ctc_empresa, cg2_cod, es1_cod) values (921001, 921, 921, 921500)");
                var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
                // The store's machines run in pt-BR, which the job's number formatting relies on.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.SGWeb.CotacaoWeb.AtualizarPrecoCotacao>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    using (var conexao = DBHelper.ConexaoBD())
                    using (var reader = DBHelper.RecuperaReader("select ctc_preco, ctc_qemb, acrescimo, observacao from cotacao_forn where ctc_cod = 921001 and ctc_empresa = 921", conexao))
                    {
                        Assert.True(reader.Read());
                        Assert.Equal(11.00m, reader.GetDecimal(0));
                        Assert.Equal(6m, reader.GetDecimal(1));
                        Assert.Equal(1.00m, reader.GetDecimal(2));
                        Assert.Equal("PRAZO 28", reader.GetString(3));
                    }
                    var devolvidos = sgweb.Recebidas.Single(r => r.Metodo == "PUT");
                    Assert.EndsWith("/lancamentos/status/integrado", devolvidos.Caminho);
                    Assert.Equal("Bearer tk-sgweb", devolvidos.Autorizacao);
                    Assert.Contains("921500", devolvidos.Corpo);
                }
                finally
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
                    Sql("delete from cotacao where ctc_empresa = 921");
                    Sql("delete from login_sgweb");
                }
            }
        }

        [Fact]
        public void Kaizen_Inventario_GeraAContagemNoInventarioComOPrecoDeCustoEFechaALinha()
        {
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'KAIZEN_INVENTARIO_TIPO_PRECO', '2')");
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'INVENTARIO_PRECO_IMPOSTO_RENDA', '1')");
            Sql("replace into usuario (us_cod, us_nome, us_sigla) values (922, 'CONTADOR 922', 'KZ')");
            Sql("replace into es1a (es1_codbarra, es1_cod) values ('7890000922001', 922001)");
            Sql("delete from es1 where es1_cod = 922001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_prcusto, es1_prcompra, es2_qatu, es1_st, es1_tributacao) values (922001, 922, 'UN', 4.5, 4, 30, '00', 1)");
            Sql("delete from es7 where es1_cod = 922001");
            Sql("delete from kaizen_inventario where cod_empresa = 922");
            Sql("insert into kaizen_inventario (cod_inventario, cod_empresa, data_inventario, codigo_barra, qtde, tipo_inventario, cod_tipo, us_cod, status) values (922, 922, now(), '7890000922001', 28, 1, 5, 922, 0)");

            var linha = Executar<global::MideZo.Modules.Processamentos.IntegracaoKaizen.IntegracaoKaizen>();

            Assert.False(linha.PossuiErro, linha.MensagemErro);
            long numero;
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader("select es7_num, es7_qfisico, es1_prunit, es7_total, es7_ciac, es7_codaux from es7 where es1_cod = 922001", conexao))
            {
                Assert.True(reader.Read());
                numero = Convert.ToInt64(reader.GetValue(0));
                Assert.Equal(28m, reader.GetDecimal(1));
                Assert.Equal(4.5m, reader.GetDecimal(2));
                Assert.Equal(126m, reader.GetDecimal(3));
                Assert.Matches("^KZ[0-9]{6}INC$", reader.GetString(4));
                Assert.Equal(5, Convert.ToInt32(reader.GetValue(5)));
            }
            Assert.Equal(922, Convert.ToInt32(Valor("select es7_empresa from es7 where es1_cod = 922001")));
            Assert.Equal(1, Contar($"select count(*) from kaizen_inventario where cod_empresa = 922 and status = 1 and cod_inventario_sg = {numero}"));
        }

        [Fact]
        public void I2_ExportarCadastros_EnviaOArquivoDeProdutosDaPastaEApagaOEnviado()
        {
            var pasta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "i2_923_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(pasta, "ENVIO"));
            var arquivo = System.IO.Path.Combine(pasta, "ENVIO", "PRODUTOS_923.xml");
            System.IO.File.WriteAllText(arquivo, "<produtos><produto codigo=\"923001\">LEITE UHT 1L</produto></produtos>");
            // The e-commerce jobs run only with the store's e-commerce parameter at 2.
            string chave = Contar("select count(*) from parametro where pr_chave = 'ECOMMERCE_HABILITADO'") > 0 ? "ECOMMERCE_HABILITADO" : "PROD_ECOMMERCE";
            string antes;
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader($"select pr_valor from parametro where empresa = 9999 and pr_chave = '{chave}'", conexao))
                antes = reader.Read() ? Convert.ToString(reader.GetValue(0)) : null;
            using (var i2 = new ServidorLocal(caminho => "{}"))
            {
                Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '2')");
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'ECOMMERCE_COMPACTAR_ARQUIVO', '0')");
                // The store sets the folder as a Windows path ending in a backslash.
                Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (923, 'ECOMMERCE_CAMINHO', '{pasta}\\\\')");
                Sql("delete from integracao where id_integracao = 6");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, token) values (curdate(), 'I2', 923, 6, '{i2.BaseUrl}', 1, 'loja923', 'tk923')");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.I2.ExportarCadastros>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = i2.Recebidas.Single();
                    Assert.StartsWith("/linear/produto?", envio.Caminho);
                    Assert.Contains("PRODUTOS_923.xml", envio.Corpo);
                    Assert.Contains("LEITE UHT 1L", envio.Corpo);
                    Assert.False(System.IO.File.Exists(arquivo));
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 6");
                    Sql(antes == null ? $"delete from parametro where empresa = 9999 and pr_chave = '{chave}'"
                                      : $"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{antes}')");
                    System.IO.Directory.Delete(pasta, true);
                }
            }
        }

        [Fact]
        public void LeCupon_EnviaAPromocaoPremiumVigenteComSeusProdutos()
        {
            using (var lecupon = new ServidorLocal(caminho => "{}"))
            {
                Sql("delete from integracao where id_integracao = 1");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, token) values (curdate(), 'LECUPON', 924, 1, '{lecupon.BaseUrl}', 1, 'dGs5MjQ=')");
                RelerCadastro("integracaoLecupon", global::MideZo.Model.Integracao.IdIntegracao.LECUPON);
                Sql("replace into promocao (codigo, empresa, descricao, data_inicio, data_final, tipo, premium) values (924, 924, 'SEMANA DO CAFE', curdate(), date_add(curdate(), interval 3 day), 4, 1)");
                Sql("delete from promocao_itens where empresa = 924");
                Sql("insert into promocao_itens (codigo, empresa, es1_cod, valor, desc_premium, es1_prvarejo) values (924, 924, 924001, 18, 15, 20)");
                Sql("replace into es1p (es1_cod, es1_desc, es1_descetiqueta) values (924001, 'CAFE EXTRA FORTE 500G', 'CAFE EXTRA 500')");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.LeCupon.ExportarPromocaoTorteFen>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = lecupon.Recebidas.Single();
                    Assert.Equal("/united/v1/cupons", envio.Caminho);
                    Assert.Equal("Basic dGs5MjQ=", envio.Autorizacao);
                    var promocao = Newtonsoft.Json.Linq.JObject.Parse(envio.Corpo);
                    Assert.Equal("924", (string)promocao["promotionCode"]);
                    Assert.Equal(924, (int)promocao["branch"]);
                    Assert.Equal("CAFE EXTRA FORTE 500G", (string)promocao["products"][0]["description"]);
                    Assert.Equal(10m, (decimal)promocao["products"][0]["basicDiscount"]);
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 1");
                    Sql("delete from promocao where empresa = 924");
                }
            }
        }

        [Fact]
        public void AntecipeHoje_BloqueiaOTituloSolicitadoLiberaORejeitadoEMarcaProcessado()
        {
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'INTEGRACAO_ANTECIPEHOJE_HABILITADO', '1')");
            Sql("delete from antecipehoje_status_antecipacao where processado = 0 or filial = 925");
            Sql("replace into fn2 (fn2_num, fn2_empresa, fn2_controle, fn2_bloqueado_antecipacao) values (925001, 925, 1, 0), (925002, 925, 0, 1)");
            Sql("insert into antecipehoje_status_antecipacao (numero_titulo, filial, status, processado, data_sincronizacao) values (925001, 925, 'solicitado', 0, now()), (925002, 925, 'REJEITADO', 0, now())");

            var linha = Executar<global::MideZo.Modules.Processamentos.AntecipeHoje.AntecipeHojeProcessarAntecipacao>();

            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.Equal(1, Contar("select count(*) from fn2 where fn2_num = 925001 and fn2_empresa = 925 and fn2_controle = 0 and fn2_bloqueado_antecipacao = 1"));
            Assert.Equal(1, Contar("select count(*) from fn2 where fn2_num = 925002 and fn2_empresa = 925 and fn2_controle = 1 and fn2_bloqueado_antecipacao = 0"));
            Assert.Equal(0, Contar("select count(*) from antecipehoje_status_antecipacao where filial = 925 and (processado = 0 or data_processamento is null)"));
        }

        [Fact]
        public void AntecipeHoje_DesdobraOTituloAntecipadoNoFornecedorDoBanco()
        {
            // An advanced title (ANTECIPADO, with the bank) is copied to a new payable of the
            // bank's advance supplier, with its fees and the record of its inclusion; the original
            // is closed as split and the status row keeps the new number.
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'INTEGRACAO_ANTECIPEHOJE_HABILITADO', '1')");
            Sql("delete from antecipehoje_status_antecipacao where processado = 0 or filial = 926");
            Sql("replace into cg2 (cg2_cod, cg2_nome, cg2_banco_numero, cg2_banco_antecipacao) values (9260, 'BANCO 926 ANTECIPACAO', 341, 1)");
            Sql("delete from fn2 where fn2_empresa = 926");
            Sql("insert into fn2 (fn2_num, fn2_empresa, cg2_cod, fn2_doc, fn2_emis, fn2_valor) values (926001, 926, 1, 'NF926A', curdate() - interval 3 day, 150), (926002, 926, 1, 'NF926B', curdate() - interval 2 day, 80)");
            Sql("delete from fn2_taxaextra where fn2_empresa = 926");
            Sql("insert into fn2_taxaextra (fn2_num, fn2_empresa, cod_taxa, vlr_taxa) values (926001, 926, '7', 4.5)");
            Sql("insert into antecipehoje_status_antecipacao (numero_titulo, filial, status, codigo_banco, processado, data_sincronizacao) values (926001, 926, 'ANTECIPADO', 341, 0, now()), (926002, 926, 'antecipado', 341, 0, now())");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.AntecipeHoje.AntecipeHojeProcessarAntecipacao>();

                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(2, Contar("select count(*) from antecipehoje_status_antecipacao s inner join fn2 n on n.fn2_num = s.numero_novo_titulo and n.fn2_empresa = 926 inner join fn2 o on o.fn2_num = s.numero_titulo and o.fn2_empresa = 926 "
                    + "where s.filial = 926 and s.processado = 1 and n.cg2_cod = 9260 and n.fn2_valor = o.fn2_valor and n.fn2_doc = concat('D ', o.fn2_doc) and n.fn2_controle = 1 "
                    + "and o.fn2_motivo = 'TÍTULO DESDOBRADO' and o.fn2_dtbaixa = o.fn2_emis and o.fn2_usuariobaixa = 9999 and o.fn2_bloqueado_antecipacao = 1"));
                Assert.Equal(4.5m, Convert.ToDecimal(Valor("select t.vlr_taxa from fn2_taxaextra t inner join antecipehoje_status_antecipacao s on s.numero_novo_titulo = t.fn2_num where s.numero_titulo = 926001 and t.fn2_empresa = 926")));
                Assert.Equal(2, Contar("select count(*) from fn2_aux a inner join antecipehoje_status_antecipacao s on s.numero_novo_titulo = a.fn2_num where s.filial = 926 and a.fn2_empresa = 926 and a.usuario_inclusao = 9999"));
            }
            finally
            {
                Sql("delete from fn2 where fn2_empresa = 926");
                Sql("delete from fn2_taxaextra where fn2_empresa = 926");
                Sql("delete from fn2_aux where fn2_empresa = 926");
                Sql("delete from cg2 where cg2_cod = 9260");
            }
        }

        [Fact]
        public void KaizenRecebimento_MarcaANotaDeEntradaComoPendenteDeRecebimentoEFechaARecepcao()
        {
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (9999, 'NFE_ENTRADA_PENDENTE', '1')");
            Sql("delete from cmd where cmd_empresa = 926");
            Sql("insert into cmd (cmd_num, cmd_serie, cmd_modelo, cmd_empresa, cg2_cod, cmd_emissao, cmd_pendentereceb) values (926001, '1', '55', 926, 926, '2026-01-10 08:30:00', 9), (926002, '1', '55', 926, 926, '2026-01-10 08:30:00', 9)");
            Sql("delete from kaizen_recebimento_mercadoria where cod_empresa = 926 or status = 0");
            Sql("insert into kaizen_recebimento_mercadoria (cod_empresa, nota_numero, nota_serie, nota_modelo, nota_empresa, fornecedor, data_emissao, us_cod, status) values (926, 926001, '1', '55', 926, 926, '2026-01-10 08:30:00', 1, 0)");

            var linha = Executar<global::MideZo.Modules.Processamentos.KaizenRecebimentoMercadoria.IntegracaoKaizen>();

            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.Equal(1, Contar("select count(*) from cmd where cmd_empresa = 926 and cmd_num = 926001 and cmd_pendentereceb = 1"));
            Assert.Equal(1, Contar("select count(*) from cmd where cmd_empresa = 926 and cmd_num = 926002 and cmd_pendentereceb = 9"));
            Assert.Equal(1, Contar("select count(*) from kaizen_recebimento_mercadoria where cod_empresa = 926 and status = 1 and data_processamento is not null"));
        }

        [Fact]
        public void Cartaz_EnviaOCartazAguardandoAoDSEGravaOLinkDeRetorno()
        {
            using (var ds = new ServidorLocal(caminho => "{\"redirect_url\":\"http://127.0.0.1/cartaz/918\"}"))
            {
                Sql("delete from integracao where id_integracao = 25");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, username) values (curdate(), 'DS', 918, 25, '{ds.BaseUrl}ds', 1, '55', 'loja918@example.com')");
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values (918, 'LOJA 918', 'FANTASIA 918', '91800000000191')");
                Sql("replace into integracao_cartaz (id, filial, titulo, tipo_cartaz, status) values (918, 918, 'OFERTAS 918', 3, 0)");
                Sql("replace into integracao_cartaz_itens (id, id_cod_integracao, filial, cod_produto, descricao_produto, valor, valor_promocional) values (918, 918, 918, 918001, 'ARROZ 5KG', 25.90, 21.90)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.IntegracaoCartaz.IntegracaoCartaz>();

                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var envio = ds.Recebidas.Single();
                    Assert.Equal("/ds/", envio.Caminho);
                    Assert.Contains("ARROZ 5KG", envio.Corpo);
                    Assert.Contains("91800000000191", envio.Corpo);
                    using (var conexao = DBHelper.ConexaoBD())
                    using (var reader = DBHelper.RecuperaReader("select status, url from integracao_cartaz where id = 918", conexao))
                    {
                        Assert.True(reader.Read());
                        Assert.Equal(1, Convert.ToInt32(reader.GetValue(0)));
                        Assert.Equal("http://127.0.0.1/cartaz/918", reader.GetString(1));
                    }
                }
                finally
                {
                    Sql("delete from integracao where id_integracao = 25");
                }
            }
        }
    }
}
