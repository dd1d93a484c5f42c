using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

namespace Linear.Tests.MideZo
{
    /// <summary>
    /// The monitor's discovery and its dispatcher path (FabricaProcessamento.TentarInstanciar, then
    /// BaseProcessamento.Executar on the monitor_processamentos row), against the local MariaDB.
    /// The licence gates of GerenciaProcessos are not passed: jobs are tried from behind them.
    /// </summary>
    [Collection("MideZo monitor")]
    public class MonitorJobsTests
    {
        public MonitorJobsTests()
        {
            Iniciar();
        }

        private static void Parametro(string chave, string valor) =>
            BaseModel.ExecutaQuery($"replace into parametro (empresa, pr_chave, pr_valor) values (9999, '{chave}', '{valor}')");

        [Fact]
        public void Migracao_RodaTodosOsScriptsNoMariaDB()
        {
            // The start's migration step: integrity checks, then every numbered script recorded in
            // migration, with the integration tables the scripts create.
            global::MideZo.Migration.Executar();
            Assert.Equal(0L, Convert.ToInt64(Valor("select count(*) from migration where executado <> 1")));
            Assert.True(Convert.ToInt64(Valor("select count(*) from migration")) >= new global::MideZo.Scripts().Collection.Select(s => s.Id).Distinct().Count());
            Assert.True(DBHelper.TabelaExistente("scudra_entidades"));
            Assert.True(DBHelper.TabelaExistente("wslinear_configuracoes"));
        }

        [Fact]
        public void Descoberta_GravaCadaJobSeladoComClasseEGrupo()
        {
            // Every sealed job gets a row whose encrypted class name decrypts back to its type, and a
            // link to its group.
            var limpar = Linha(84);
            Assert.Equal(typeof(global::MideZo.Modules.Processamentos.LimparPedidosParciais).FullName, limpar.ReferenciaClasse);
            Assert.NotNull(FabricaProcessamento.TentarInstanciar(limpar.ReferenciaClasse));

            var concilia = Linha(IdDe<global::MideZo.Modules.Processamentos.Concilia.ConciliaProcessaTransacoes>());
            Assert.Equal(typeof(global::MideZo.Modules.Processamentos.Concilia.ConciliaProcessaTransacoes).FullName, concilia.ReferenciaClasse);

            int grupo = GrupoProcessamento.Concilia.Id();
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader($"select count(*) from relacao_grupo_processamento_monitor_processamento where id_processamento = {concilia.IdProcessamento} and id_grupo_processamento = {grupo}", conexao))
            {
                Assert.True(reader.Read());
                Assert.True(reader.GetInt64(0) >= 1);
            }
            Assert.Contains(Processamento.RecuperarProcessamentos(), p => p.IdProcessamento == (int)Processamento.Lista.RenovacaoLicenca);
        }

        private static int IdDe<T>() where T : global::MideZo.Core.Modules.Processamentos.BaseProcessamento, new() => new T().Id();

        [Fact]
        public void Concilia_ComProcessadoraQuatro_ConciliaPeloServidorCom_SemErro()
        {
            int id = IdDe<global::MideZo.Modules.Processamentos.Concilia.ConciliaProcessaTransacoes>();
            Parametro("CTRL_CARTOES_PROCESSADORAVAN", "4");
            var linha = Executar(id);
            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.False(linha.EmExecucao);
        }

        [Fact]
        public void Concilia_ComOutraProcessadora_FechaSemErroOuRegistraFalha()
        {
            // A gate thrown with code -987654321 counts as a finished run that keeps its message;
            // a gate thrown without it is recorded as a failure.
            Parametro("CTRL_CARTOES_PROCESSADORAVAN", "1");
            try
            {
                var pagamento = Executar(IdDe<global::MideZo.Modules.Processamentos.Concilia.ConciliaPesquisaPagamento>());
                Assert.False(pagamento.PossuiErro);
                Assert.Contains("CTRL_CARTOES_PROCESSADORAVAN", pagamento.MensagemErro);

                var transacoes = Executar(IdDe<global::MideZo.Modules.Processamentos.Concilia.ConciliaProcessaTransacoes>());
                Assert.True(transacoes.PossuiErro);
                Assert.Contains("CTRL_CARTOES_PROCESSADORAVAN", transacoes.MensagemErro);
            }
            finally { Parametro("CTRL_CARTOES_PROCESSADORAVAN", "4"); }
        }

        [Fact]
        public void FechamentoRegistroEstoque_CopiaEs1ParaODiarioDoMes()
        {
            // ERP closing 83 passes the daily-closing gate with MONITOR_FECHAMENTO_DIARIO = 1 and
            // copies each es1 row into diarioMMyy for today.
            Parametro("MONITOR_FECHAMENTO_DIARIO", "1");
            BaseModel.ExecutaQuery("replace into es1 (es1_cod, es1_empresa, es2_qatu, es1_prcusto) values (990161, 61, 12.5, 3.25)");
            try
            {
                var linha = Executar(83);
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                string tabela = "diario" + DateTime.Now.ToString("MMyy");
                Assert.Equal(12.5m, Convert.ToDecimal(Valor($"select es2_qatu from {tabela} where es1_cod = 990161 and es1_empresa = 61 and data = curdate()")));
            }
            finally { BaseModel.ExecutaQuery("delete from es1 where es1_cod = 990161"); }
        }

        [Fact]
        public void WmsQuebec_Exportar_ChamaOServidorComEMarcaConcluido()
        {
            int id = IdDe<global::MideZo.Modules.Processamentos.WmsQuebec.WmsQuebecExportar>();
            Parametro("WMS_INTEGRACAO_EXTERNA", "1");
            BaseModel.ExecutaQuery("update quebec_status_integracao set executado = 0");
            var linha = Executar(id);
            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.Equal(1, Convert.ToInt32(Valor("select executado from quebec_status_integracao where id = 7")));

            Parametro("WMS_INTEGRACAO_EXTERNA", "0");
            try { Assert.True(Executar(id).PossuiErro); }
            finally { BaseModel.ExecutaQuery("delete from parametro where pr_chave = 'WMS_INTEGRACAO_EXTERNA'"); }
        }

        [Fact]
        public void ApagaMovPreco_MantemAsUltimasDatasDoParametro()
        {
            // Internal job 34: with MOVPRECO_DIAS = 2 only the two most recent dates stay.
            Parametro("MOVPRECO_DIAS", "2");
            BaseModel.ExecutaQuery("delete from movpreco where es1_cod = 990162");
            foreach (var dia in new[] { "2001-01-01", "2001-01-02", "2001-01-03" })
                BaseModel.ExecutaQuery($"insert into movpreco (es1_cod, es1_empresa, data) values (990162, 62, '{dia}')");
            BaseModel.ExecutaQuery("delete from movpreco where es1_cod <> 990162");

            var linha = Executar(34);
            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from movpreco where es1_cod = 990162")));
            Assert.Null(Valor("select id from movpreco where data = '2001-01-01'"));
        }

        [Fact]
        public void LimparPedidosParciais_ApagaPedidoAntigoComSeusDados()
        {
            // ERP maintenance 84: recovered orders older than yesterday go with their data rows.
            BaseModel.ExecutaQuery("insert into pedidos_recuperados (ultima_atualizacao) values ('2001-01-01 10:00:00')");
            long antigo = Convert.ToInt64(Valor("select max(id) from pedidos_recuperados"));
            BaseModel.ExecutaQuery($"insert into pedido_recuperado_dados (id_pedido_recuperado, dados) values ({antigo}, 'x')");
            BaseModel.ExecutaQuery("insert into pedidos_recuperados (ultima_atualizacao) values (now())");
            long atual = Convert.ToInt64(Valor("select max(id) from pedidos_recuperados"));

            var linha = Executar(84);
            Assert.False(linha.PossuiErro, linha.MensagemErro);
            Assert.Null(Valor($"select id from pedidos_recuperados where id = {antigo}"));
            Assert.Null(Valor($"select id from pedido_recuperado_dados where id_pedido_recuperado = {antigo}"));
            Assert.NotNull(Valor($"select id from pedidos_recuperados where id = {atual}"));
        }

        [Fact]
        public void Tarefa_DeleteSemWhereEmMaiusculas_NaoRoda()
        {
            // A remote task's DELETE without WHERE is refused in capitals as in lower case.
            Sql("create table if not exists tarefa_t005 (id int)");
            try
            {
                Sql("insert into tarefa_t005 values (1)");
                new Tarefa { IdTarefa = -8140, Comando = "DELETE FROM tarefa_t005", Operacao = 2, TipoExecucao = 1 }.ExecutarComando();
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from tarefa_t005")));
            }
            finally { Sql("drop table if exists tarefa_t005"); }
        }

        [Fact]
        public void Despachante_RodaNaPropriaPassadaOJobVencido()
        {
            // The dispatcher's pass asks help_gman's control table whether a backup is running,
            // then runs the due rows: here only job 84, whose run drops the old partial orders.
            Sql("insert into pedidos_recuperados (ultima_atualizacao) values ('2001-01-01 10:00:00'), ('2001-01-02 10:00:00')");
            const string antigos = "select count(*) from pedidos_recuperados where ultima_atualizacao < '2002-01-01'";
            Sql("update monitor_processamentos set running = 1 where id_processamento <> 84");
            Sql("update monitor_processamentos set running = 0, possui_erro = 0, habilitado = 1, data_proxima_execucao = null where id_processamento = 84");
            try
            {
                new global::MideZo.Core.Modules.Processamentos.GerenciadorProcessamentos().Enfileirar();
                for (int i = 0; i < 100 && Convert.ToInt64(Valor(antigos)) > 0; i++)
                    System.Threading.Thread.Sleep(200);
                Assert.Equal(0L, Convert.ToInt64(Valor(antigos)));
            }
            finally { Sql("update monitor_processamentos set running = 0"); }
        }

        [Fact]
        public void VipCommerce_ProdutoParcial_SoComEcommerceHabilitado()
        {
            // E-commerce job 24 runs the export through the COM server only when the e-commerce
            // parameter is 2; otherwise the run is recorded as failed with that parameter's name.
            int id = IdDe<global::MideZo.Modules.Processamentos.VipCommerce.VipCommerceExportaProdutoParcial>();
            string chave = Convert.ToInt64(Valor("select count(*) from parametro where pr_chave = 'ECOMMERCE_HABILITADO'")) > 0
                ? "ECOMMERCE_HABILITADO" : "PROD_ECOMMERCE";
            object antes = Valor($"select pr_valor from parametro where empresa = 9999 and pr_chave = '{chave}'");
            Parametro(chave, "2");
            var linha = Executar(id);
            Assert.False(linha.PossuiErro, linha.MensagemErro);

            Parametro(chave, "1");
            try
            {
                linha = Executar(id);
                Assert.True(linha.PossuiErro);
                Assert.Contains(chave, linha.MensagemErro);
            }
            finally
            {
                // The store's setting goes back as it was (a parameter left at 2 installs the
                // e-commerce triggers at the next migration).
                if (antes == null) BaseModel.ExecutaQuery($"delete from parametro where empresa = 9999 and pr_chave = '{chave}'");
                else Parametro(chave, Convert.ToString(antes));
            }
        }

        [Fact]
        public void TriggerEs1Update_ComPcpHabilitado_LevaOBlocoDoCalendarioPcp()
        {
            // With PCP_HABILITADO = 1 the es1 update trigger gets the block that clears the
            // production calendar of a product made inactive.
            Parametro("PCP_HABILITADO", "1");
            try
            {
                global::MideZo.MysqlTriggers.CriarTriggerEs1Update();
                Assert.Contains("pcp_calendario_itens", Convert.ToString(Valor("select action_statement from information_schema.triggers where trigger_schema = database() and trigger_name = 'tg_es1_update'")));
            }
            finally
            {
                BaseModel.ExecutaQuery("delete from parametro where pr_chave = 'PCP_HABILITADO'");
                global::MideZo.MysqlTriggers.CriarTriggerEs1Update();
            }
        }

        [Fact]
        public void DeliveryIPao_AtualizaPedidosPelaBibliotecaDaPastaSoComAIntegracaoAtiva()
        {
            // Delivery job 31 loads LinearIntegraDelivery.dll from its own folder and asks it to
            // update the orders only while the iPão row of integracao_delivery is active.
            int id = IdDe<global::MideZo.Modules.Processamentos.Delivery.ImportaPedidoIPao>();
            object antes = Valor("select ativo from integracao_delivery where codigo_aplicativo = 0");
            // The job joins the folder and the file name as the monitor's own process gives its
            // folder (ending in a slash); the test host's folder has none under Mono.
            var setup = (AppDomainSetup)typeof(AppDomain).GetProperty("SetupInformationNoCopy", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain);
            string pasta = setup.ApplicationBase;
            setup.ApplicationBase = pasta.TrimEnd('/') + "/";
            try
            {
                BaseModel.ExecutaQuery("replace into integracao_delivery (codigo_aplicativo, ativo) values (0, 1)");
                var linha = Executar(id);
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.NotNull(LinearIntegraDelivery.iPao.Communication.UltimaAtualizacao);

                BaseModel.ExecutaQuery("update integracao_delivery set ativo = 0 where codigo_aplicativo = 0");
                linha = Executar(id);
                Assert.True(linha.PossuiErro);
                Assert.Contains("IPão", linha.MensagemErro);
            }
            finally
            {
                BaseModel.ExecutaQuery(antes == null ? "delete from integracao_delivery where codigo_aplicativo = 0"
                    : $"update integracao_delivery set ativo = {antes} where codigo_aplicativo = 0");
                setup.ApplicationBase = pasta;
            }
        }
    }

    [CollectionDefinition("MideZo monitor", DisableParallelization = true)]
    public class MonitorCollection { }
}
