using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Linear.Tests.MideZoIntegracoes;
using Xunit;

namespace Linear.Tests.MideZoJobs
{
    /// <summary>
    /// The monitor's loyalty exports, ERP jobs and closings through the dispatcher path
    /// (FabricaProcessamento.TentarInstanciar, then BaseProcessamento.Executar on the job's row), on
    /// seeded rows of their own, with the outside API on a 127.0.0.1 listener.
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsRestantesTests
    {
        public MonitorJobsRestantesTests()
        {
            Assert.True(DBHelper.CarregaConfiguracoes());
            Assert.NotNull(typeof(global::MideZo.Modules.Processamentos.LimparPedidosParciais).Assembly);
            new FabricaGrupos().Construir();
            new FabricaProcessamento().Construir();
        }

        private static void Sql(string sql) => BaseModel.ExecutaQuery(sql);

        private static Processamento Executar<T>() where T : global::MideZo.Core.Modules.Processamentos.BaseProcessamento, new()
        {
            int id = new T().Id();
            var processamento = Processamento.RecuperarProcessamentos(id).Single();
            var job = FabricaProcessamento.TentarInstanciar(processamento.ReferenciaClasse);
            Assert.IsType<T>(job);
            processamento.SetarEmExecucao();
            job.Executar(processamento);
            return Processamento.RecuperarProcessamentos(id).Single();
        }

        private static object Valor(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conexao))
                return reader.Read() ? reader.GetValue(0) : null;
        }

        private static void Integracao(string nome, int id, int filial, string url, string versao) =>
            Sql($"replace into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, token, versao) values (curdate(), '{nome}', {filial}, {id}, '{url}', 1, 'loja{filial}@teste', 'tk-{filial}', '{versao}')");

        /// <summary>Sets an ERP parameter for the test and gives back a step that puts the old value back.</summary>
        private static Action Parametro(string chave, string valor)
        {
            var antigo = Valor($"select pr_valor from parametro where empresa = 9999 and pr_chave = '{chave}'");
            Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{valor}')");
            return () => Sql(antigo == null
                ? $"delete from parametro where empresa = 9999 and pr_chave = '{chave}'"
                : $"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{antigo}')");
        }

        /// <summary>The stores with stock movement are kept a day in the process cache (Empresa): read them again.</summary>
        private static void EsquecerEmpresasComMovimento()
        {
            var cache = Type.GetType("System.Runtime.Caching.MemoryCache, System.Runtime.Caching, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a");
            dynamic padrao = cache.GetProperty("Default").GetValue(null);
            padrao.Remove("TodasComMovimentoEstoque", null);
        }

        [Fact]
        public void Fechamento_MargemESugestao_GravamOsValoresDoLinearUtilNoProduto()
        {
            // Closings 39 and 40 run for each store with a stock movement table this month; the
            // LinearUtil server works out the margin over cost and the suggested prices.
            string mov = $"mov934estoque{DateTime.Now:MMyy}";
            var restaurar = Parametro("MONITOR_FECHAMENTO_DIARIO", "1");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('934', 'LOJA 934', 'LOJA 934')");
            Sql($"create table if not exists {mov} (id int)");
            EsquecerEmpresasComMovimento();
            Sql("delete from es1 where es1_cod = 934001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_prcusto, es1_prcustomedio, es1_prvarejo, es1_margemcom) values (934001, 934, 1, 10, 8, 15, 20)");
            try
            {
                var margem = Executar<global::MideZo.Modules.Processamentos.Fechamento.CalculaMargemAplicada>();
                Assert.False(margem.PossuiErro, margem.MensagemErro);
                Assert.Equal(50m, Convert.ToDecimal(Valor("select es1_ultmargem from es1 where es1_cod = 934001 and es1_empresa = 934")));

                var sugestao = Executar<global::MideZo.Modules.Processamentos.Fechamento.CalculaPrecoSugestao>();
                Assert.False(sugestao.PossuiErro, sugestao.MensagemErro);
                Assert.Equal(12m, Convert.ToDecimal(Valor("select es1_prsugestao from es1 where es1_cod = 934001 and es1_empresa = 934")));
                Assert.Equal(9.6m, Convert.ToDecimal(Valor("select es1_prsugestaomedia from es1 where es1_cod = 934001 and es1_empresa = 934")));
            }
            finally
            {
                restaurar();
                Sql("delete from es1 where es1_cod = 934001");
                Sql($"drop table if exists {mov}");
                Sql("delete from empresa where emp_codigo = '934'");
                EsquecerEmpresasComMovimento();
            }
        }

        [Fact]
        public void ManutencaoErp_BaixasValidadeELimite_AtualizamSoAsLinhasVencidas()
        {
            // Jobs 7, 8, 11 and 13: each one update driven by its parameter (days, months, percent);
            // with the parameter at zero the run is recorded as failed with the parameter's name.
            var restaurar = new[]
            {
                Parametro("PC_BAIXA_AUTO", "10"), Parametro("SUGESTAOCOMPRA_BAIXA_AUTO", "5"),
                Parametro("FIDELIDADE_VALIDADE_PONTOS", "6"), Parametro("CLI_LIMITE_AUTO", "30"),
            };
            var antigo = DateTime.Today.AddYears(-1).ToString("yyyy-MM-dd");
            var hoje = DateTime.Today.ToString("yyyy-MM-dd");
            Sql("delete from cm11 where cm11_empresa = 935");
            Sql($"insert into cm11 (cm11_num, cm11_empresa, cm11_dtentrega, cmd_num) values (935001, 935, '{antigo}', 'Aberto'), (935002, 935, '{hoje}', 'Parcial')");
            Sql("delete from sugestaocompra where es1_empresa = 935");
            Sql($"insert into sugestaocompra (data, es1_cod, es1_empresa, cm11_num) values ('{antigo}', 1, 935, '0'), ('{hoje}', 2, 935, '0')");
            Sql("delete from fidelidade where fdl_empresa = 935");
            Sql($"insert into fidelidade (fdl_cod, fdl_empresa, cg1_cod, fdl_data, fdl_pontos, fdl_ativo) values (935001, 935, 935001, '{antigo}', 10, 0), (935002, 935, 935001, '{hoje}', 10, 0)");
            Sql("delete from cg1 where cg1_cod in (935001, 935002)");
            Sql("insert into cg1 (cg1_cod, cg1_nome, cg1_renda, cg1_limite, cg1_limiteseparado) values (935001, 'CLIENTE 935', 2000, 0, 1), (935002, 'SEM RENDA 935', null, 77, 0)");
            try
            {
                Assert.False(Executar<global::MideZo.Modules.Processamentos.BaixaAutomaticaPedidoCompra>().PossuiErro);
                Assert.Equal("Baixado", Valor("select cmd_num from cm11 where cm11_num = 935001 and cm11_empresa = 935"));
                Assert.Equal("Parcial", Valor("select cmd_num from cm11 where cm11_num = 935002 and cm11_empresa = 935"));

                Assert.False(Executar<global::MideZo.Modules.Processamentos.BaixaAutomaticaSugestaoCompra>().PossuiErro);
                Assert.Equal("999998", Valor("select cm11_num from sugestaocompra where es1_empresa = 935 and es1_cod = 1"));
                Assert.Equal("0", Valor("select cm11_num from sugestaocompra where es1_empresa = 935 and es1_cod = 2"));

                Assert.False(Executar<global::MideZo.Modules.Processamentos.FidelidadeValidadePontos>().PossuiErro);
                Assert.Equal(1, Convert.ToInt32(Valor("select fdl_ativo from fidelidade where fdl_cod = 935001")));
                Assert.Equal(0, Convert.ToInt32(Valor("select fdl_ativo from fidelidade where fdl_cod = 935002")));

                Assert.False(Executar<global::MideZo.Modules.Processamentos.ProcessaLimiteCliente>().PossuiErro);
                Assert.Equal(300m, Convert.ToDecimal(Valor("select cg1_limite from cg1 where cg1_cod = 935001")));
                Assert.Equal(300m, Convert.ToDecimal(Valor("select cg1_limite2 from cg1 where cg1_cod = 935001")));
                Assert.Equal(77m, Convert.ToDecimal(Valor("select cg1_limite from cg1 where cg1_cod = 935002")));

                Parametro("PC_BAIXA_AUTO", "0");
                var falha = Executar<global::MideZo.Modules.Processamentos.BaixaAutomaticaPedidoCompra>();
                Assert.True(falha.PossuiErro);
                Assert.Contains("PC_BAIXA_AUTO", falha.MensagemErro);
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from cm11 where cm11_empresa = 935");
                Sql("delete from sugestaocompra where es1_empresa = 935");
                Sql("delete from fidelidade where fdl_empresa = 935");
                Sql("delete from cg1 where cg1_cod in (935001, 935002)");
            }
        }

        [Fact]
        public void CresceVendas_ExportaVendasTotal_EnviaOTotalDeOntemEGravaOControle()
        {
            var ontem = DateTime.Today.AddDays(-1);
            string tabela = $"log931venda{ontem:MMyy}";
            using (var api = new ServidorIntegracao(c => "{}"))
            {
                Integracao("CRESCEVENDAS", 17, 931, api.BaseUrl, "2");
                Sql($"drop table if exists {tabela}");
                Sql($"create table {tabela} (cupom int, total decimal(10,2), desconto decimal(10,2), acrescimo decimal(10,2), data date, tipo int)");
                Sql($"insert into {tabela} values (1, 100, 10, 2, '{ontem:yyyy-MM-dd}', 1), (2, 50, 0, 0, '{ontem:yyyy-MM-dd}', 1), (3, 70, 0, 0, '{ontem:yyyy-MM-dd}', 2)");
                Sql("create table if not exists crescevendas_controle_totalvendas (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("delete from crescevendas_controle_totalvendas where filial = 931");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.CresceVendas.ExportaVendasTotal>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("admin/api/v2/shops/overall"));
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Contains("\"quantity\":2", envio.Corpo);
                    Assert.Contains("\"total\":142", envio.Corpo);
                    Assert.Equal(ontem, Convert.ToDateTime(Valor("select data_ultima_exportacao from crescevendas_controle_totalvendas where filial = 931")));
                    Assert.Equal(0, Convert.ToInt32(Valor("select possui_erro from crescevendas_controle_totalvendas where filial = 931")));
                }
                finally
                {
                    Sql($"drop table if exists {tabela}");
                    Sql("delete from integracao where filial = 931");
                }
            }
        }

        [Fact]
        public void MercaFacil_ExportaOperadores_EnviaOsOperadoresDaLojaComTokenEGravaOControle()
        {
            using (var api = new ServidorIntegracao(c => "{\"success\":true}"))
            {
                Integracao("MERCAFACIL", 10, 932, api.BaseUrl, "2.2");
                Sql("delete from operador where numero in (93201, 93202)");
                Sql("insert into operador (numero, nome, cpf, empresa) values (93201, 'ANA CAIXA', '11122233344', 932), (93202, 'BIA OUTRA LOJA', '55566677788', 933)");
                Sql("create table if not exists mercafacil_controle_operadores (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("delete from mercafacil_controle_operadores where filial = 932");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.MercaFacil.ExportaOperadores>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("api/v2/operators"));
                    Assert.Equal("Bearer tk-932", envio.Autorizacao);
                    Assert.Contains("ANA CAIXA", envio.Corpo);
                    Assert.DoesNotContain("BIA OUTRA LOJA", envio.Corpo);
                    Assert.Equal(0, Convert.ToInt32(Valor("select possui_erro from mercafacil_controle_operadores where filial = 932")));
                }
                finally
                {
                    Sql("delete from operador where numero in (93201, 93202)");
                    Sql("delete from integracao where filial = 932");
                }
            }
        }
    }
}
