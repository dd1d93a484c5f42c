using System;
using System.Linq;
using EvneNex.DB;
using LinearMonitorCommons.Model;
using MideZo.Core;
using MideZo.Core.Model;
using Linear.Tests.ZenriVanIntegracoes;
using Xunit;
using static Linear.Tests.MideZo.MonitorTestes;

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
            Iniciar();
        }

        private static void Integracao(string nome, int id, int filial, string url, string versao) =>
            Sql($"replace into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, client_id, token, versao) values (curdate(), '{nome}', {filial}, {id}, '{url}', 1, 'loja{filial}@teste', 'tk-{filial}', '{versao}')");

        /// <summary>
        /// The month's TEF log (shared by every store) with the columns the PDV gives it; a copy
        /// made earlier with fewer columns gets the missing ones.
        /// </summary>
        private static string LogTefDoMes()
        {
            const string colunas = "status smallint(1) not null default 0, caixa varchar(3) not null default '', cupom varchar(6) not null default '', empresa smallint(3) not null default 1, emissao date, hora time null default null, nsu varchar(40) not null default '', nsusitef varchar(15) not null default '', valor decimal(16,3) not null default 0, parcelas smallint(2) not null default '1', bin varchar(6) not null default '', tipo smallint(1) not null default 0, mode smallint(4) not null default 0, modedesc varchar(100) not null default '', bandeira int(5) not null default 0, instituicao varchar(100) not null default '', autorizadora int(5) not null default 0, operador int(6) not null default 0, cupom_tef varchar(6) not null default '', dtcancel date null default null, origem smallint(1) not null default 0, carteira smallint(3) not null default 0, dttransacao date null default null, autorizacao varchar(100) null default '', cod_estabelecimento varchar(50) null default '', num_cartao_fatura varchar(20) not null default 0, num_fatura varchar(6) not null default 0, cg1_cod int(10) not null default 0, cpf_cod varchar(14) not null default 0, ultimos_digitos_cartao varchar(4) not null default ''";
            string tef = $"logtef{DateTime.Today:yyMM}";
            Sql($"create table if not exists {tef} ({colunas}, seq int(11) not null auto_increment, primary key (caixa, empresa, emissao, nsu, carteira), unique index seq (seq))");
            Sql($"alter table {tef} " + string.Join(", ", colunas.Split(new[] { ", " }, StringSplitOptions.None).Select(c => "add column if not exists " + c)));
            return tef;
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
        public void FechamentoEstoqueProduto_GravaEstoqueIdealECriticoMinimoMaximoPelaSecao()
        {
            // Closing 41: the LinearUtil server gives each product of a store with stock movement
            // its daily turnover; then every active product with turnover and turnover days gets
            // its ideal stock (days x turnover) and its critical, minimum and maximum stock as its
            // section's share of it.
            string mov = $"mov947estoque{DateTime.Now:MMyy}";
            var restaurar = Parametro("MONITOR_FECHAMENTO_DIARIO", "1");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('947', 'LOJA 947', 'LOJA 947')");
            Sql($"create table if not exists {mov} (id int)");
            EsquecerEmpresasComMovimento();
            Sql("replace into st_secao (tab_cod, tab_desc, estoque_critico, estoque_minimo, estoque_maximo) values (947, 'SECAO 947', 20, 50, 150)");
            Sql("replace into es1p (es1_cod, es1_desc, es1_secao) values (947001, 'PRODUTO 947', 947), (947002, 'PRODUTO 948', 947)");
            Sql("delete from es1 where es1_cod in (947001, 947002)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_giro, es1_diasgiro) values (947001, 947, 1, 4, 10), (947002, 948, 1, 2, 15)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ProcessaEstoqueProduto>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                // Store 948 has no movement table: its turnover stays and drives the stock levels.
                Assert.Equal(30m, Convert.ToDecimal(Valor("select es1_es from es1 where es1_cod = 947002 and es1_empresa = 948")));
                Assert.Equal(6m, Convert.ToDecimal(Valor("select es1_estcritico from es1 where es1_cod = 947002 and es1_empresa = 948")));
                Assert.Equal(15m, Convert.ToDecimal(Valor("select es1_estminimo from es1 where es1_cod = 947002 and es1_empresa = 948")));
                Assert.Equal(45m, Convert.ToDecimal(Valor("select es1_estmaximo from es1 where es1_cod = 947002 and es1_empresa = 948")));
            }
            finally
            {
                restaurar();
                Sql("delete from es1 where es1_cod in (947001, 947002)");
                Sql("delete from es1p where es1_cod in (947001, 947002)");
                Sql("delete from st_secao where tab_cod = 947");
                Sql($"drop table if exists {mov}");
                Sql("delete from empresa where emp_codigo = '947'");
                EsquecerEmpresasComMovimento();
            }
        }

        [Fact]
        public void FechamentoReposicao_PedeAoCentroDeDistribuicaoOQueFaltaAteOEstoqueMaximo()
        {
            // Closing 37: for each store with stock movement that is not the distribution centre,
            // a central product below its minimum stock (counting open orders) is ordered from
            // the centre's supplier up to its maximum, with the buyer of the parameter.
            string mov = $"mov955estoque{DateTime.Now:MMyy}";
            var restaurar = new[]
            {
                Parametro("MONITOR_FECHAMENTO_DIARIO", "1"), Parametro("PC_CENTRAL_DISTRIBUICAO_REP_AUTO", "1"),
                Parametro("PC_CENTRAL_DISTRIBUICAO_REP_AUTO_COMPRADOR", "955"),
            };
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_centdist) values ('954', 'CD 954', 'CD 954', '95400000000154', 1), ('955', 'LOJA 955', 'LOJA 955', '95500000000155', 0)");
            Sql($"create table if not exists {mov} (id int)");
            EsquecerEmpresasComMovimento();
            Sql("replace into cg2 (cg2_cod, cg2_cgc, cg2_nome, cg2_codcondpag) values (954, '95400000000154', 'CD 954', 954)");
            Sql("replace into fn4 (fn4_cod, fn4_desc, fn4_cond, fn4_ativo) values (954, '28 DIAS', '28DD954', 1)");
            Sql("replace into cg9 (cg9_cod, cg9_nome, cg9_ativo) values (955, 'COMPRADOR 955', 1)");
            Sql("replace into es1p (es1_cod, es1_desc, es1_pd_central) values (955001, 'ARROZ 955', 1), (955002, 'FEIJAO 955', 1), (955003, 'OLEO 955', 1)");
            Sql("delete from es1 where es1_cod in (955001, 955002, 955003)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_suspenso, es2_qatu, es1_estminimo, es1_estmaximo, es1_qembc, es1_prvarejo, es1_prcompra, es1_um, es1_um2, es1_hrpralterado) values " +
                "(955001, 955, 1, 0, 2, 5, 20, 1, 10, 6, 'UN', 'UN', '08:00:00'), (955002, 955, 1, 0, 8, 5, 20, 1, 10, 6, 'UN', 'UN', '08:00:00'), " +
                "(955003, 955, 1, 0, 0, 5, 30, 12, 10, 6, 'CX', 'UN', '08:00:00')");
            // 30 units in packages of 12 leave 6, half a package: above the 40% tolerance, so
            // the order rounds down to two packages.
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (955, 'PC_CENTRAL_DISTRIBUICAO_REP_AUTO_ARREDONDA', '40')");
            Sql("delete from cm11 where cm11_empresa = 955");
            Sql("delete from cm11a where cm11_empresa = 955");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ReposicaoAutomaticaMercadoria>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);

                Assert.Equal(954L, Convert.ToInt64(Valor("select cg2_cod from cm11 where cm11_empresa = 955")));
                Assert.Equal(955L, Convert.ToInt64(Valor("select cg9_cod from cm11 where cm11_empresa = 955")));
                Assert.Equal(18m, Convert.ToDecimal(Valor("select cm11_quant from cm11a where cm11_empresa = 955 and es1_cod = 955001")));
                Assert.Null(Valor("select cm11_quant from cm11a where cm11_empresa = 955 and es1_cod = 955002"));
                Assert.Equal(24m, Convert.ToDecimal(Valor("select cm11_quant from cm11a where cm11_empresa = 955 and es1_cod = 955003")));
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from cm11 where cm11_empresa = 955");
                Sql("delete from cm11a where cm11_empresa = 955");
                Sql("delete from auditoria where historico like '%CD 954%'");
                Sql("delete from es1 where es1_cod in (955001, 955002, 955003)");
                Sql("delete from es1p where es1_cod in (955001, 955002, 955003)");
                Sql("delete from parametro where empresa = 955 and pr_chave = 'PC_CENTRAL_DISTRIBUICAO_REP_AUTO_ARREDONDA'");
                Sql("delete from cg9 where cg9_cod = 955");
                Sql("delete from fn4 where fn4_cod = 954");
                Sql("delete from cg2 where cg2_cod = 954");
                Sql($"drop table if exists {mov}");
                Sql("delete from empresa where emp_codigo in ('954', '955')");
                EsquecerEmpresasComMovimento();
            }
        }

        [Fact]
        public void FechamentoEstoqueAbc_GravaMinimoEMaximoPeloGiroEOsDiasDaClasse()
        {
            // Closing 36: for each store with stock movement, minimum and maximum stock are the
            // daily turnover times the store's days for the product's ABC class.
            string mov = $"mov944estoque{DateTime.Now:MMyy}";
            var restaurar = new[] { Parametro("MONITOR_FECHAMENTO_DIARIO", "1"), Parametro("PROD_CALCULA_ESTOQUE_MIM_MAX", "1") };
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (944, 'PROD_CALCULA_ESTOQUE_MAX_DIAS', '30;20;10'), (944, 'PROD_CALCULA_ESTOQUE_MIM_DIAS', '10;5;2')");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('944', 'LOJA 944', 'LOJA 944')");
            Sql($"create table if not exists {mov} (id int)");
            EsquecerEmpresasComMovimento();
            Sql("delete from es1 where es1_cod in (944001, 944002)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_giro, es1_classeabc) values (944001, 944, 1, 2, 'B'), (944002, 944, 1, 0.5, 'C2')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ProcessaEstoqueClassificacaoAbc>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(40m, Convert.ToDecimal(Valor("select es1_estmaximo from es1 where es1_cod = 944001 and es1_empresa = 944")));
                Assert.Equal(10m, Convert.ToDecimal(Valor("select es1_estminimo from es1 where es1_cod = 944001 and es1_empresa = 944")));
                Assert.Equal(5m, Convert.ToDecimal(Valor("select es1_estmaximo from es1 where es1_cod = 944002 and es1_empresa = 944")));
                Assert.Equal(1m, Convert.ToDecimal(Valor("select es1_estminimo from es1 where es1_cod = 944002 and es1_empresa = 944")));
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from parametro where empresa = 944");
                Sql("delete from es1 where es1_cod in (944001, 944002)");
                Sql($"drop table if exists {mov}");
                Sql("delete from empresa where emp_codigo = '944'");
                EsquecerEmpresasComMovimento();
            }
        }

        [Fact]
        public void FechamentoTesouraria_BaixaOTituloDeHojeDaCarteiraAutomaticaComOValorLiquidoNoCaixaBanco()
        {
            // Closing 35: each open receivable due today in a wallet with automatic settlement is
            // settled; its net value (less its extra fees) goes to a new bank/cash movement with
            // its control row, and the title's treasury cash row points at that movement.
            var restaurar = Parametro("MONITOR_FECHAMENTO_DIARIO", "1");
            Sql("replace into carteiras (codigo, empresa, baixa_automatica, descricao) values (952, 952, 1, 'CARTEIRA 952')");
            Sql("replace into st_taxas (tab_cod, tab_desc, tp_operacao) values (9521, 'TAXA 952', '-')");
            Sql("delete from fn1 where fn1_empresa = 952");
            Sql("insert into fn1 (fn1_num, fn1_empresa, fn1_doc, fn1_parc, fn1_vencreal, fn1_valor, cg6_cod, tes_carteira, fnb_cod, fn1_hist) values " +
                "(952001, 952, 'DOC952', 1, curdate(), 100, 5, 952, '11', 'TITULO 952'), (952002, 952, 'DOC952B', 1, curdate() + interval 1 day, 50, 5, 952, '11', 'AMANHA 952')");
            Sql("delete from fn1_taxaextra where fn1_empresa = 952");
            Sql("insert into fn1_taxaextra (fn1_num, fn1_empresa, cod_taxa, vlr_taxa) values (952001, 952, 9521, 2.5)");
            Sql("delete from tes_caixa where codempresa = 952");
            Sql("insert into tes_caixa (codempresa, fn1_num) values (952, 952001)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.BaixaAutomaticaTesouraria>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);

                Assert.Equal(DateTime.Today, Convert.ToDateTime(Valor("select fn1_dtbaixa from fn1 where fn1_num = 952001 and fn1_empresa = 952")));
                Assert.Equal(DBNull.Value, Valor("select fn1_dtbaixa from fn1 where fn1_num = 952002 and fn1_empresa = 952"));
                var caixaBanco = Convert.ToInt64(Valor("select fn5_num from fn5 where fn1_num = 952001 and fn5_empresa = 952"));
                Assert.Equal(97.5m, Convert.ToDecimal(Valor($"select fn5_valor from fn5 where fn5_num = {caixaBanco}")));
                Assert.Equal("Baixa Automática pelo MideZo", Valor($"select fn5_hist from fn5 where fn5_num = {caixaBanco}"));
                Assert.Equal(1, Convert.ToInt32(Valor($"select origem from fn5_aux where fn5_num = {caixaBanco}")));
                Assert.Equal(caixaBanco, Convert.ToInt64(Valor("select fn5_num from tes_caixa where codempresa = 952")));
            }
            finally
            {
                restaurar();
                Sql("delete from fn5_aux where fn5_num in (select fn5_num from fn5 where fn5_empresa = 952)");
                Sql("delete from fn5 where fn5_empresa = 952");
                Sql("delete from tes_caixa where codempresa = 952");
                Sql("delete from fn1_taxaextra where fn1_empresa = 952");
                Sql("delete from fn1 where fn1_empresa = 952");
                Sql("delete from st_taxas where tab_cod = 9521");
                Sql("delete from carteiras where codigo = 952 and empresa = 952");
            }
        }

        [Fact]
        public void ProcessaLotes_BaixaOChequeDoLoteDepositadoNoBancoDoLoteELancaNoCaixaBanco()
        {
            // Job 14 (FIN_LOTE_PROCESSAR = SIM): each cheque of a batch deposited before the grace days is settled into
            // the batch's bank with the deposit date; with FIN_CHQ_GERACAIXABANCO = SIM it also gets
            // a bank/cash movement, only once.
            var restaurar = new[] { Parametro("FIN_LOTE_PROCESSAR", "SIM"), Parametro("FIN_LOTE_CARENCIA", "2"), Parametro("FIN_CHQ_GERACAIXABANCO", "SIM") };
            Sql("delete from lote where lot_empresa = 953");
            Sql("insert into lote (lot_num, lot_empresa, lot_deposito, cg6_cod) values (953001, 953, curdate() - interval 5 day, 77), (953002, 953, curdate(), 77)");
            Sql("delete from lote_item where lot_empresa = 953");
            Sql("insert into lote_item (lot_num, lot_empresa, fn1_num, fn1_empresa, status) values (953001, 953, 953001, 953, 0), (953002, 953, 953002, 953, 0)");
            Sql("delete from fn1 where fn1_empresa = 953");
            Sql("insert into fn1 (fn1_num, fn1_empresa, fn1_doc, fn1_parc, fn1_vencreal, fn1_valor, cg6_cod, fnb_cod, fn1_cheque, fn1_tipo) values " +
                "(953001, 953, 'CHQ953', 1, curdate(), 80, 5, '11', '000953', 'CH'), (953002, 953, 'CHQ953B', 1, curdate(), 40, 5, '11', '000954', 'CH')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.ProcessaLotes>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(DateTime.Today, Convert.ToDateTime(Valor("select fn1_dtbaixa from fn1 where fn1_num = 953001 and fn1_empresa = 953")));
                Assert.Equal(77L, Convert.ToInt64(Valor("select cg6_cod from fn1 where fn1_num = 953001 and fn1_empresa = 953")));
                Assert.Equal(DateTime.Today.AddDays(-5), Convert.ToDateTime(Valor("select fn1_dtcheque from fn1 where fn1_num = 953001 and fn1_empresa = 953")));
                Assert.Equal(80m, Convert.ToDecimal(Valor("select fn5_valor from fn5 where fn1_num = 953001 and fn5_empresa = 953")));
                Assert.Equal(DBNull.Value, Valor("select fn1_dtbaixa from fn1 where fn1_num = 953002 and fn1_empresa = 953"));

                Assert.False(Executar<global::MideZo.Modules.Processamentos.ProcessaLotes>().PossuiErro);
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from fn5 where fn1_num = 953001 and fn5_empresa = 953")));
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from fn5_aux where fn5_num in (select fn5_num from fn5 where fn5_empresa = 953)");
                Sql("delete from fn5 where fn5_empresa = 953");
                Sql("delete from fn1 where fn1_empresa = 953");
                Sql("delete from lote_item where lot_empresa = 953");
                Sql("delete from lote where lot_empresa = 953");
            }
        }

        [Fact]
        public void BaixaLotesValidade_TiraAVendaDoMesDosLotesQueVencemPrimeiro()
        {
            // Closing 80 (CONTROLE_VALIDADE_BAIXA_AUTOMATICA = 1): the stock that left each product
            // with open lots since the last closing comes off its lots in expiry order; a lot used
            // up is closed, and each change has an audit line. Stock that came in goes to one lot.
            string mov = $"mov957estoque{DateTime.Now:MMyy}";
            var restaurar = new[] { Parametro("MONITOR_FECHAMENTO_DIARIO", "1"), Parametro("CONTROLE_VALIDADE_BAIXA_AUTOMATICA", "1") };
            Sql("replace into es1p (es1_cod, es1_desc) values (957001, 'IOGURTE 957'), (957002, 'QUEIJO 957')");
            Sql("delete from es1v where es1_empresa = 957");
            Sql("insert into es1v (es1_cod, es1_empresa, es1v_quant, es1v_dtvalidade, es1v_status) values " +
                "(957001, 957, 3, curdate() + interval 5 day, 0), (957001, 957, 10, curdate() + interval 20 day, 0), (957002, 957, 3, curdate() + interval 9 day, 0)");
            // The movements count from the last daily closing (the ERP's): yesterday's.
            bool fechamentoNosso = Valor("select data from fechamento where data = curdate() - interval 1 day") == null;
            if (fechamentoNosso) Sql("insert into fechamento (data) values (curdate() - interval 1 day)");
            Sql($"drop table if exists {mov}");
            Sql($"create table {mov} (es1_cod int, es1_empresa int, data date, quant decimal(16,3), tipo char(1), hist varchar(60), modulo varchar(30))");
            Sql($"insert into {mov} values (957001, 957, curdate(), 4, 'S', 'VENDA PDV', 'ECF'), (957001, 957, curdate(), 1, 'S', 'VENDA NF', 'FA7'), (957001, 957, curdate(), 9, 'S', 'Reserva pedido', 'PV'), (957002, 957, curdate(), 5, 'E', 'TRANSFERENCIA', 'Transf')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.BaixaAutomaticaLotesValidade>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);

                Assert.Equal(1, Convert.ToInt32(Valor("select es1v_status from es1v where es1_empresa = 957 and es1v_dtvalidade = curdate() + interval 5 day")));
                Assert.Equal(0m, Convert.ToDecimal(Valor("select es1v_quant from es1v where es1_empresa = 957 and es1v_dtvalidade = curdate() + interval 5 day")));
                Assert.Equal(8m, Convert.ToDecimal(Valor("select es1v_quant from es1v where es1_empresa = 957 and es1v_dtvalidade = curdate() + interval 20 day")));
                Assert.Equal("8.000 0", Valor("select concat(es1v_quant, ' ', es1v_status) from es1v where es1_cod = 957002"));
                Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from auditoria where empresa = 957 and historico like 'Alteração Automática do Produto: 957001 %'")));
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from es1v where es1_empresa = 957");
                Sql("delete from es1p where es1_cod in (957001, 957002)");
                Sql("delete from auditoria where empresa = 957");
                if (fechamentoNosso) Sql("delete from fechamento where data = curdate() - interval 1 day");
                Sql($"drop table if exists {mov}");
            }
        }

        [Fact]
        public void FechamentoPagarPendente_MarcaSoOTituloVencidoHaMaisDosDiasDoParametro()
        {
            // Closing 82: open payables due more than FIN_MAXIMO_DIAS_BAIXA days ago become
            // pending, each with an audit line; without the parameter the run fails.
            var restaurar = new[] { Parametro("MONITOR_FECHAMENTO_DIARIO", "1"), Parametro("FIN_MAXIMO_DIAS_BAIXA", "10") };
            Sql("delete from fn2 where fn2_empresa = 940");
            Sql("insert into fn2 (fn2_num, fn2_empresa, fn2_venc, fn2_pendente) values (940001, 940, curdate() - interval 30 day, 0), (940002, 940, curdate() - interval 2 day, 0)");
            Sql("insert into fn2 (fn2_num, fn2_empresa, fn2_venc, fn2_dtbaixa, fn2_pendente) values (940003, 940, curdate() - interval 30 day, curdate(), 0)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Fechamento.ProcessarPagarPendente>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(1, Convert.ToInt32(Valor("select fn2_pendente from fn2 where fn2_num = 940001 and fn2_empresa = 940")));
                Assert.Equal(0, Convert.ToInt32(Valor("select fn2_pendente from fn2 where fn2_num = 940002 and fn2_empresa = 940")));
                Assert.Equal(0, Convert.ToInt32(Valor("select fn2_pendente from fn2 where fn2_num = 940003 and fn2_empresa = 940")));
                Assert.NotNull(Valor("select codigo from auditoria where historico like 'Filial: 940 - Financeiro: 940001 %'"));

                Parametro("FIN_MAXIMO_DIAS_BAIXA", "0");
                var semParametro = Executar<global::MideZo.Modules.Processamentos.Fechamento.ProcessarPagarPendente>();
                Assert.True(semParametro.PossuiErro);
                Assert.Contains("FIN_MAXIMO_DIAS_BAIXA", semParametro.MensagemErro);
            }
            finally
            {
                foreach (var passo in Enumerable.Reverse(restaurar)) passo();
                Sql("delete from fn2 where fn2_empresa = 940");
                Sql("delete from auditoria where historico like 'Filial: 940 - %'");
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
        public void ImportacaoCCB_GeraOPedidoDeCompraDoXmlDaPastaEMoveOArquivo()
        {
            // Job 116: each supplier order XML in the store's folder becomes a purchase order for
            // the supplier of its CNPJ, with the store's buyer, and the file goes to Processados.
            string pasta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ccb942_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(pasta);
            System.IO.File.WriteAllText(System.IO.Path.Combine(pasta, "pedido942.xml"),
                "<pedido><CNPJ>94200000000142</CNPJ><IDEMPRESA>942</IDEMPRESA><cPed>P942</cPed><dEmit>2026-01-10</dEmit><cPagto>30DD942</cPagto>" +
                "<det><prod><cEAN>7891000942001</cEAN><qPed>3</qPed><vUnit>4</vUnit><xProd>ARROZ 942</xProd></prod></det></pedido>");
            // The job's log table is made by the monitor's migration, run at its start.
            if (!BaseModel.TabelaExiste("importacaoccb")) global::MideZo.Migration.Executar();
            var restaurar = Parametro("PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB", "942");
            Sql($"replace into parametro (empresa, pr_chave, pr_valor) values (942, 'PC_CAMINHO_XML_IMPORTACAO_CCB', '{pasta}'), (942, 'PC_COMPRADOR_IMPORTACAO_CCB', '942')");
            Sql("replace into cg2 (cg2_cod, cg2_cgc) values (942, '94200000000142')");
            Sql("replace into cg9 (cg9_cod, cg9_nome, cg9_ativo) values (942, 'COMPRADOR 942', 0)");
            Sql("replace into fn4 (fn4_cod, fn4_desc, fn4_cond, fn4_ativo) values (942, '30 DIAS', '30DD942', 1)");
            Sql("delete from es1 where es1_cod = 942001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_um) values (942001, 942, 1, 'UN')");
            Sql("delete from es1a where es1_cod = 942001");
            Sql("insert into es1a (es1_codbarra, es1_cod) values ('7891000942001', 942001)");
            Sql("delete from cm11 where cm11_empresa = 942");
            Sql("delete from cm11a where cm11_empresa = 942");
            // An older file whose name only ends like this one does not make it a repeat.
            Sql("insert into importacaoccb (datahoralog, filial, localarquivo, erro) values (now(), 942, '/ccb942/Processados/velhopedido942.xml', 'ok')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Importacoes.ImportacaoCCBXml>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(942L, Convert.ToInt64(Valor("select cg2_cod from cm11 where cm11_empresa = 942")));
                Assert.Equal(942L, Convert.ToInt64(Valor("select cg9_cod from cm11 where cm11_empresa = 942")));
                Assert.Equal(12m, Convert.ToDecimal(Valor("select cm11_total from cm11 where cm11_empresa = 942")));
                Assert.Equal(3m, Convert.ToDecimal(Valor("select cm11_quant from cm11a where cm11_empresa = 942 and es1_cod = 942001")));
                Assert.Equal("ok", Valor("select erro from importacaoccb where filial = 942 order by id desc limit 1"));
                Assert.True(System.IO.File.Exists(System.IO.Path.Combine(pasta, "Processados", "pedido942.xml")));
            }
            finally
            {
                restaurar();
                Sql("delete from parametro where empresa = 942");
                Sql("delete from cm11 where cm11_empresa = 942");
                Sql("delete from cm11a where cm11_empresa = 942");
                Sql("delete from importacaoccb where filial = 942");
                Sql("delete from es1 where es1_cod = 942001");
                Sql("delete from es1a where es1_cod = 942001");
                System.IO.Directory.Delete(pasta, true);
            }
        }

        [Fact]
        public void BloqueioClienteAtraso_BloqueiaSoOClienteComTituloVencidoHaMaisDosDias()
        {
            // Job 9: auto-block customers with an open receivable overdue by more than
            // CLI_AUTO_BLOQUEIO_ATRASO days get a block record and are made inactive.
            var restaurar = Parametro("CLI_AUTO_BLOQUEIO_ATRASO", "30");
            Sql("delete from cg1 where cg1_cod in (945001, 945002)");
            Sql("insert into cg1 (cg1_cod, cg1_nome, cg1_ativo, cg1_autobloqueio) values (945001, 'ATRASADO 945', 0, 1), (945002, 'EM DIA 945', 0, 1)");
            Sql("delete from fn1 where fn1_empresa = 945");
            Sql("insert into fn1 (fn1_num, fn1_empresa, cg1_cod, fn1_vencreal, fn1_valor) values (945001, 945, 945001, curdate() - interval 60 day, 10), (945002, 945, 945002, curdate() - interval 5 day, 10)");
            Sql("delete from cg1_bloqueio where cg1_cod in (945001, 945002)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.BloqueioClienteAtraso>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(1, Convert.ToInt32(Valor("select cg1_ativo from cg1 where cg1_cod = 945001")));
                Assert.Equal(0, Convert.ToInt32(Valor("select cg1_ativo from cg1 where cg1_cod = 945002")));
                Assert.StartsWith("Bloqueio Autom", (string)Valor("select motivo from cg1_bloqueio where cg1_cod = 945001"));
                Assert.Null(Valor("select motivo from cg1_bloqueio where cg1_cod = 945002"));
            }
            finally
            {
                restaurar();
                Sql("delete from cg1 where cg1_cod in (945001, 945002)");
                Sql("delete from fn1 where fn1_empresa = 945");
                Sql("delete from cg1_bloqueio where cg1_cod in (945001, 945002)");
                Sql("delete from auditoria where historico like 'Cliente 94500%'");
            }
        }

        [Fact]
        public void FechamentoCarteira_AvancaOUltimoFechamentoQuandoOPeriodoJaPassou()
        {
            // Job 15: a wallet closed by period moves its last closing one period on once that
            // period has ended; one whose period is still running keeps its date.
            Sql("replace into carteiras (codigo, descricao, tipovencimento, meses, ultimofechamento) values (946, 'SEMANAL 946', 9, 1, curdate() - interval 10 day), (947, 'QUINZENAL 947', 9, 2, curdate() - interval 10 day)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.ProcessaUltimoFechamentoCarteiraTesouraria>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(DateTime.Today.AddDays(-3), Convert.ToDateTime(Valor("select ultimofechamento from carteiras where codigo = 946")));
                Assert.Equal(DateTime.Today.AddDays(-10), Convert.ToDateTime(Valor("select ultimofechamento from carteiras where codigo = 947")));
            }
            finally { Sql("delete from carteiras where codigo in (946, 947)"); }
        }

        [Fact]
        public void FracionaAuditoria_MoveOMesPassadoParaATabelaDoMesEMantemOAtual()
        {
            // Job 132: audit rows of past months go to auditoriaYYMM; this month's stay.
            var passado = DateTime.Today.AddMonths(-1);
            string tabela = $"auditoria{passado:yyMM}";
            Sql($"insert into auditoria (data, hora, modulo, operacao, historico, empresa) values ('{passado:yyyy-MM-dd}', '10:00:00', 'TESTE 936', 'Passado', 'h936', 936)");
            long antigo = Convert.ToInt64(Valor("select max(codigo) from auditoria where empresa = 936"));
            Sql($"insert into auditoria (data, hora, modulo, operacao, historico, empresa) values (curdate(), '10:00:00', 'TESTE 936', 'Atual', 'h936', 936)");
            long atual = Convert.ToInt64(Valor("select max(codigo) from auditoria where empresa = 936"));
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.FracionaAuditoria.FracionaAuditoria>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Null(Valor($"select codigo from auditoria where codigo = {antigo}"));
                Assert.Equal("Passado", Valor($"select operacao from {tabela} where codigo = {antigo}"));
                Assert.NotNull(Valor($"select codigo from auditoria where codigo = {atual}"));
            }
            finally
            {
                Sql("delete from auditoria where empresa = 936");
                if (BaseModel.TabelaExiste(tabela)) Sql($"delete from {tabela} where empresa = 936");
            }
        }

        [Fact]
        public void SmartTef_EnviaAVendaPendenteAoPosComOTokenEMarcaEnviada()
        {
            // Job 125: for each store with SmartTEF on, a token from the auth route, then each
            // pending sale posted as a charge (register + receipt number) and marked sent.
            using (var api = new ServidorLocal(c => c.EndsWith("auth/token") ? "{\"jwt\":\"tk937\"}" : "{\"ok\":true}"))
            {
                Sql("delete from integracao where filial = 937");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd, token) values (curdate(), 'SMARTTEF', 937, 20, '{api.BaseUrl.TrimEnd('/')}', 1, 'pos937', 'senha937', 'chave937')");
                Sql("delete from smarttef_auth where filial = 937");
                Sql("delete from smarttef_vendas where filial = 937");
                Sql("insert into smarttef_vendas (cupom, data, caixa, filial, valor, status) values ('123', curdate(), '7', 937, 25.5, 0)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.POSControle.SmartTEF>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var login = api.Recebidas.Single(r => r.Caminho.EndsWith("/v2/auth/token"));
                    Assert.Equal("username=pos937&password=senha937", login.Corpo);
                    var envio = api.Recebidas.Single(r => r.Caminho.EndsWith("/v3/smart-tef/newItem"));
                    Assert.Contains("tk937", envio.Autorizacao);
                    Assert.Contains("7000123", envio.Corpo);
                    Assert.Equal(1, Convert.ToInt32(Valor("select status from smarttef_vendas where filial = 937")));
                    Assert.Equal("tk937", Valor("select auth from smarttef_auth where filial = 937"));
                }
                finally
                {
                    Sql("delete from integracao where filial = 937");
                    Sql("delete from smarttef_auth where filial = 937");
                    Sql("delete from smarttef_vendas where filial = 937");
                }
            }
        }

        [Fact]
        public void SmartTef_CaixaECupomQueSeEmendamIguais_EnviaCobrancasDistintas()
        {
            // Register 1 receipt 21 and register 12 receipt 1 are two charges, not both "121".
            using (var api = new ServidorLocal(c => c.EndsWith("auth/token") ? "{\"jwt\":\"tk9385\"}" : "{\"ok\":true}"))
            {
                Sql("delete from integracao where filial = 9385");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd, token) values (curdate(), 'SMARTTEF', 9385, 20, '{api.BaseUrl.TrimEnd('/')}', 1, 'pos9385', 'senha9385', 'chave9385')");
                Sql("delete from smarttef_auth where filial = 9385");
                Sql("delete from smarttef_vendas where filial = 9385");
                Sql("insert into smarttef_vendas (cupom, data, caixa, filial, valor, status) values ('21', curdate(), '1', 9385, 1, 0), ('1', curdate(), '12', 9385, 2, 0)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.POSControle.SmartTEF>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    var ids = api.Recebidas.Where(r => r.Caminho.EndsWith("/v3/smart-tef/newItem"))
                        .Select(r => Newtonsoft.Json.Linq.JObject.Parse(r.Corpo)["IDCobranca"].ToString()).ToList();
                    Assert.Equal(2, ids.Distinct().Count());
                }
                finally
                {
                    Sql("delete from integracao where filial = 9385");
                    Sql("delete from smarttef_auth where filial = 9385");
                    Sql("delete from smarttef_vendas where filial = 9385");
                }
            }
        }

        [Fact]
        public void SmartTefConsultaRecebimentos_GravaOPagamentoDaCobrancaPagaEFechaAVenda()
        {
            // Job 133: each sale already sent (status 1) is asked for by register + receipt; a
            // paid charge (21) has its payments written and the sale closes (2). The sale's id is
            // past 32767, as in a store that has used SmartTEF for a while.
            string pagamentos = "[{\\\"NameBase\\\":\\\"Dinheiro\\\",\\\"TEFNSUHost\\\":\\\"NSU946\\\",\\\"TEFDataHora\\\":\\\"" + DateTime.Today.ToString("yyyy-MM-dd") + "T10:00:00\\\",\\\"TEFAutorizacao\\\":\\\"AUT946\\\",\\\"PaidAmount\\\":\\\"25.50\\\"}]";
            using (var api = new ServidorLocal(c => c.EndsWith("auth/token") ? "{\"jwt\":\"tk946\"}"
                : "{\"ResponseCode\":\"200\",\"Data\":{\"ComandaStatus\":\"21\",\"Pagamentos\":\"" + pagamentos + "\"}}"))
            {
                Sql("delete from integracao where filial = 946");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd, token) values (curdate(), 'SMARTTEF', 946, 20, '{api.BaseUrl.TrimEnd('/')}', 1, 'pos946', 'senha946', 'chave946')");
                Sql("delete from smarttef_auth where filial = 946");
                Sql("delete from smarttef_vendas where filial = 946");
                Sql("insert into smarttef_vendas (id, cupom, data, caixa, filial, valor, status, operador) values (40946, '946', curdate(), '8', 946, 25.5, 1, '5')");
                LogTefDoMes();
                var id = Convert.ToInt32(Valor("select id from smarttef_vendas where filial = 946"));
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.POSControle.SmartTefConsultaRecebimentos>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var consulta = api.Recebidas.Single(r => r.Caminho.EndsWith("/v3/smart-tef/get-status"));
                    Assert.Contains("8000946", consulta.Corpo);
                    Assert.Equal(25.5m, Convert.ToDecimal(Valor($"select valor from smarttef_vendas_pagamentos where id = {id} and teftipo = 'DINHEIRO'")));
                    Assert.Equal(2, Convert.ToInt32(Valor("select status from smarttef_vendas where filial = 946")));
                }
                finally
                {
                    Sql("delete from integracao where filial = 946");
                    Sql("delete from smarttef_auth where filial = 946");
                    Sql("delete from smarttef_vendas where filial = 946");
                    Sql($"delete from smarttef_vendas_pagamentos where id = {id}");
                    Sql("alter table smarttef_vendas auto_increment = 1");
                }
            }
        }

        [Fact]
        public void ImportacaoInstituicaoTef_CadastraAsInstituicoesNovasDoLogTefEDaCodigosAQueNaoTem()
        {
            // Job 106: an institution of the month's TEF log not yet registered gets a row with its
            // brand and authorizer codes; one registered without codes gets them in its own row.
            string tef = LogTefDoMes();
            Sql($"delete from {tef} where empresa = 961");
            Sql($"insert into {tef} (caixa, cupom, empresa, emissao, nsu, instituicao, bandeira, autorizadora) values ('1', '1', 961, curdate(), 'n961a', 'BANCO 961 DEBITO', 31, 5), ('1', '2', 961, curdate(), 'n961b', 'BANCO 961 CREDITO', 32, 6)");
            Sql("delete from st_instituicaocartaotef where tab_desc like 'BANCO 961%'");
            Sql("insert into st_instituicaocartaotef (tab_cod, tab_desc) values (9610, 'BANCO 961 CREDITO')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Interno.ImportacaoInstituicaoTef>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.NotNull(Valor("select tab_cod from st_instituicaocartaotef where tab_desc = 'BANCO 961 DEBITO' and cod_bandsitef = 31 and cod_autorsitef = 5"));
                Assert.Equal("9610", Convert.ToString(Valor("select group_concat(tab_cod) from st_instituicaocartaotef where tab_desc = 'BANCO 961 CREDITO' and cod_bandsitef = 32 and cod_autorsitef = 6")));
            }
            finally
            {
                Sql($"delete from {tef} where empresa = 961");
                Sql("delete from st_instituicaocartaotef where tab_desc like 'BANCO 961%'");
            }
        }

        [Fact]
        public void ProcessaCheques_BaixaOsChequesVencidosNoBancoDaLojaComSeuLancamento()
        {
            // Job 12: each store's open cheques (bank number, no return reason) due more than
            // FIN_CHEQUES_CARENCIA days ago are settled into the store's FIN_CHEQUES_BANCO, each
            // with its bank entry; a cheque still in the grace period stays open.
            var restaurar = new[] { Parametro("FIN_CHEQUES_BAIXAAUTO", "SIM"), Parametro("FIN_CHEQUES_CARENCIA", "2") };
            Sql("replace into parametro (empresa, pr_chave, pr_valor) values (962, 'FIN_CHEQUES_BANCO', '341')");
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia) values ('962', 'LOJA 962', 'LOJA 962')");
            Sql("delete from fn1 where fn1_empresa = 962");
            Sql("insert into fn1 (fn1_num, fn1_empresa, fn1_valor, fn1_cheque, cg1_banco_num, fn1_vencreal) values (962001, 962, 50, '1001', 1, curdate() - interval 5 day), (962002, 962, 70, '1002', 237, curdate() - interval 3 day), (962003, 962, 90, '1003', 1, curdate())");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.ProcessaCheques>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal("962001,962002", Convert.ToString(Valor("select group_concat(fn1_num order by fn1_num) from fn1 where fn1_empresa = 962 and fn1_dtbaixa = curdate() and cg6_cod = 341")));
                Assert.Equal(120m, Convert.ToDecimal(Valor("select sum(fn5_valor) from fn5 where fn5_empresa = 962 and cg6_cod = 341 and fn5_recpag = 'E'")));
                Assert.IsType<DBNull>(Valor("select fn1_dtbaixa from fn1 where fn1_num = 962003 and fn1_empresa = 962"));
            }
            finally
            {
                foreach (var passo in restaurar) passo();
                Sql("delete from parametro where empresa = 962");
                Sql("delete from fn1 where fn1_empresa = 962");
                Sql("delete from fn5 where fn5_empresa = 962");
                Sql("delete from empresa where emp_codigo = '962'");
            }
        }

        [Fact]
        public void NCMAgendados_AplicaAMudancaDoDiaEAdiaAQueAReceitaSoIniciaDepois()
        {
            // Job 104: a product's scheduled NCM change that has started goes to es1 (NCM, CEST,
            // benefit) and is marked done; one whose NCM the federal table starts later is moved
            // to that date and waits.
            Sql("delete from es1 where es1_cod in (963001, 963002)");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ncm) values (963001, 963, '11111111'), (963001, 964, '11111111'), (963002, 963, '22222222')");
            Sql("delete from es1_agendancm where es1_cod in (963001, 963002)");
            Sql("insert into es1_agendancm (es1_cod, ncm, cest, es1_beneficio, inicio) values (963001, '96300001', '0100100', 'SP000963', curdate() - interval 1 day), (963002, '96300002', '', '', curdate() - interval 1 day)");
            Sql("replace into st_ncm_rfb_new (ncm, inicio) values ('96300002', curdate() + interval 10 day)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.Interno.NCMAgendados>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(2L, Convert.ToInt64(Valor("select count(*) from es1 where es1_cod = 963001 and es1_ncm = '96300001' and es1_cest = '0100100' and es1_beneficio = 'SP000963'")));
                Assert.Equal(1, Convert.ToInt32(Valor("select atualizado from es1_agendancm where es1_cod = 963001")));
                Assert.Equal("22222222", Valor("select es1_ncm from es1 where es1_cod = 963002"));
                Assert.Equal(DateTime.Today.AddDays(10), Convert.ToDateTime(Valor("select inicio from es1_agendancm where es1_cod = 963002 and atualizado = 0")));
            }
            finally
            {
                Sql("delete from es1 where es1_cod in (963001, 963002)");
                Sql("delete from es1_agendancm where es1_cod in (963001, 963002)");
                Sql("delete from st_ncm_rfb_new where ncm = '96300002'");
            }
        }

        [Fact]
        public void SmartTefConsultaRecebimentos_GravaOCartaoNoLogTefComACarteiraDaInstituicao()
        {
            // Job 133: a paid charge's card payments go to the month's TEF log, each with the
            // store's wallet for its institution, modality and installments (through the wallet's
            // TEF link, or else its own TEF columns).
            string hoje = DateTime.Today.ToString("yyyy-MM-dd");
            string pagamentos = "[{\\\"NameBase\\\":\\\"Cartao\\\",\\\"TEFType\\\":\\\"01\\\",\\\"TEFCartaoStr\\\":\\\"VISA\\\",\\\"TEFParcelas\\\":\\\"1\\\",\\\"TEFNSUHost\\\":\\\"NSU966A\\\",\\\"TEFDataHora\\\":\\\"" + hoje + "T10:00:00\\\",\\\"PaidAmount\\\":\\\"10.00\\\"},"
                + "{\\\"NameBase\\\":\\\"Cartao\\\",\\\"TEFType\\\":\\\"02\\\",\\\"TEFCartaoStr\\\":\\\"MASTER\\\",\\\"TEFParcelas\\\":\\\"3\\\",\\\"TEFNSUHost\\\":\\\"NSU966B\\\",\\\"TEFDataHora\\\":\\\"" + hoje + "T10:01:00\\\",\\\"PaidAmount\\\":\\\"30.00\\\"}]";
            using (var api = new ServidorLocal(c => c.EndsWith("auth/token") ? "{\"jwt\":\"tk966\"}"
                : "{\"ResponseCode\":\"200\",\"Data\":{\"ComandaStatus\":\"21\",\"Pagamentos\":\"" + pagamentos + "\"}}"))
            {
                Sql("delete from integracao where filial = 966");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, username, pwd, token) values (curdate(), 'SMARTTEF', 966, 20, '{api.BaseUrl.TrimEnd('/')}', 1, 'pos966', 'senha966', 'chave966')");
                Sql("delete from smarttef_auth where filial = 966");
                Sql("delete from smarttef_vendas where filial = 966");
                Sql("insert into smarttef_vendas (cupom, data, caixa, filial, valor, status, operador) values ('966', curdate(), '9', 966, 40, 1, '5')");
                Sql("replace into st_instituicaocartaotef (tab_cod, tab_desc) values (9661, 'SMARTTEF DEBITO VISA'), (9662, 'SMARTTEF CREDITO MASTER')");
                Sql("replace into carteiras (codigo, empresa, descricao, ativo) values (9661, 966, 'DEBITO VISA 966', 1)");
                Sql("replace into carteiras (codigo, empresa, descricao, ativo, instituicaotef, modalidadetef, modalidadetefcond, parcelastef) values (9662, 966, 'CREDITO MASTER 966', 1, 9662, 2, 2, 3)");
                Sql("delete from carteiras_tef where emp_carteira = 966");
                Sql("insert into carteiras_tef (cod_carteira, emp_carteira, instituicaotef, modalidadetef, modalidadetefcond, parcelastef) values (9661, 966, 9661, 1, 0, 1)");
                string tef = LogTefDoMes();
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.POSControle.SmartTefConsultaRecebimentos>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Equal(9661, Convert.ToInt32(Valor($"select carteira from {tef} where empresa = 966 and nsu = 'NSU966A' and mode = 100")));
                    Assert.Equal(9662, Convert.ToInt32(Valor($"select carteira from {tef} where empresa = 966 and nsu = 'NSU966B' and mode = 202 and parcelas = 3")));
                    Assert.Equal(2, Convert.ToInt32(Valor("select status from smarttef_vendas where filial = 966")));
                }
                finally
                {
                    Sql("delete from integracao where filial = 966");
                    Sql("delete from smarttef_auth where filial = 966");
                    Sql("delete from smarttef_vendas where filial = 966");
                    Sql($"delete from {tef} where empresa = 966");
                    Sql("delete from carteiras_tef where emp_carteira = 966");
                    Sql("delete from carteiras where empresa = 966");
                    Sql("delete from st_instituicaocartaotef where tab_cod in (9661, 9662)");
                }
            }
        }

        [Fact]
        public void ValidacaoNCM_ListaOProdutoComNCMForaDaTabelaDaReceita()
        {
            // Job 131 runs the API's NCM check in-process: a product whose NCM is not in the
            // federal table comes out in es1_validancm flagged on the NCM.
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_uf, emp_regime) values ('938', 'LOJA 938', 'LOJA 938', 'SP', 3)");
            Sql("delete from es1 where es1_cod = 938001");
            Sql("insert into es1 (es1_cod, es1_empresa, es1_ativo, es1_ncm, es1_st) values (938001, 938, 1, '99999999', '000')");
            Sql("replace into es1p (es1_cod, es1_desc) values (938001, 'PRODUTO NCM 938')");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.ValidacaoNCM>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.NotEqual(0, Convert.ToInt32(Valor("select ncm from es1_validancm where es1_cod = 938001 and es1_empresa = 938")));
            }
            finally
            {
                Sql("delete from es1 where es1_cod = 938001");
                Sql("delete from es1p where es1_cod = 938001");
                Sql("delete from empresa where emp_codigo = '938'");
            }
        }

        [Fact]
        public void WSLinear_ApagaOsRegistrosAntigosSoComOWSLinearHabilitado()
        {
            // Jobs 79 and 74 run the API's clean-up in-process: processing rows older than 60 days
            // and integration logs older than WSLINEAR_DIAS_LOGS_INTEGRACOES go; with the API's
            // configuration off the run fails with that reason.
            var wsLinear = WSLinearHabilitado();
            var restaurar = Parametro("WSLINEAR_DIAS_LOGS_INTEGRACOES", "30");
            Sql("delete from wslinear_processamento where loja = 939");
            Sql("insert into wslinear_processamento (loja, rv, dhProcessamento) values (939, 1, now() - interval 100 day), (939, 2, now())");
            Sql("delete from integracao_logs where nome_integracao = 'TESTE939'");
            Sql("insert into integracao_logs (nome_integracao, data) values ('TESTE939', curdate() - interval 400 day), ('TESTE939', curdate())");
            try
            {
                var processamentos = Executar<global::MideZo.Modules.Processamentos.WSLinear.ApagarRegistrosProcessamentos>();
                Assert.False(processamentos.PossuiErro, processamentos.MensagemErro);
                Assert.Equal(2L, Convert.ToInt64(Valor("select max(rv) from wslinear_processamento where loja = 939")));
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from wslinear_processamento where loja = 939")));

                var logs = Executar<global::MideZo.Modules.Processamentos.WSLinear.ApagarRegistrosLogs>();
                Assert.False(logs.PossuiErro, logs.MensagemErro);
                Assert.Equal(1L, Convert.ToInt64(Valor("select count(*) from integracao_logs where nome_integracao = 'TESTE939'")));

                Sql("update cydero_configuracoes set habilitado = 0");
                var desligado = Executar<global::MideZo.Modules.Processamentos.WSLinear.ApagarRegistrosLogs>();
                Assert.True(desligado.PossuiErro);
                Assert.Contains("WSLinear", desligado.MensagemErro);
            }
            finally
            {
                restaurar();
                wsLinear();
                Sql("delete from wslinear_processamento where loja = 939");
                Sql("delete from integracao_logs where nome_integracao = 'TESTE939'");
            }
        }

        [Fact]
        public void WSLinear_ApagarArquivosLogs_ApagaAsPastasEOsLogsDeAntesDosDiasDoParametro()
        {
            // Job 73 runs the API's log clean-up in-process: under the program's log folder, the
            // year, month and day folders and the dated log files older than WSLINEAR_DIAS_LOGS go.
            var wsLinear = WSLinearHabilitado();
            var restaurar = Parametro("WSLINEAR_DIAS_LOGS", "30");
            string logs = EvneNex.Model.clsGeralBM.RetornaDiretorioBase().Replace('\\', '/').TrimEnd('/') + "/Logs/";
            var antes = DateTime.Now.AddDays(-30).AddMonths(-1);
            string anoPassado = logs + $"{DateTime.Now.Year - 1}/01";
            string anoAntigo = logs + "2019/07", mesAntigo = logs + $"{antes:yyyy}/{antes:MM}/{antes:dd}";
            string logAntigo = logs + "m5teste 2019-07-01.log", logDeHoje = logs + $"m5teste {DateTime.Today:yyyy-MM-dd}.log";
            System.IO.Directory.CreateDirectory(anoAntigo);
            System.IO.File.WriteAllText(anoAntigo + "/m5teste.log", "x");
            System.IO.Directory.CreateDirectory(mesAntigo);
            System.IO.File.WriteAllText(mesAntigo + "/m5teste.log", "x");
            System.IO.File.WriteAllText(logAntigo, "x");
            System.IO.File.WriteAllText(logDeHoje, "x");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.ApagarArquivosLogs>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.False(System.IO.Directory.Exists(anoAntigo));
                Assert.False(System.IO.Directory.Exists(mesAntigo));
                Assert.False(System.IO.File.Exists(logAntigo));
                Assert.True(System.IO.File.Exists(logDeHoje));

                // Kept 800 days, last year's folder is still within the limit and stays.
                Parametro("WSLINEAR_DIAS_LOGS", "800");
                System.IO.Directory.CreateDirectory(anoPassado);
                System.IO.File.WriteAllText(anoPassado + "/m5teste.log", "x");
                linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.ApagarArquivosLogs>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.True(System.IO.Directory.Exists(anoPassado));
            }
            finally
            {
                restaurar();
                wsLinear();
                System.IO.File.Delete(logDeHoje);
                if (System.IO.Directory.Exists(anoPassado)) System.IO.Directory.Delete(anoPassado, true);
            }
        }

        [Fact]
        public void WSLinear_RecuperaCertificado_GravaOA1DaLojaNoArquivoDoCnpj()
        {
            // Job 69 runs the API's certificate step in-process: each store's A1 certificate kept in
            // the database becomes the pfx file of its CNPJ root in the program's folder.
            string pasta = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cert959_" + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(pasta);
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("sh",
                "-c \"openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj '/CN=LOJA 959:95900000000159' -keyout k.pem -out c.pem 2>/dev/null" +
                " && openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey k.pem -in c.pem -out c.pfx\"") { WorkingDirectory = pasta, UseShellExecute = false }).WaitForExit();
            byte[] pfx = System.IO.File.ReadAllBytes(System.IO.Path.Combine(pasta, "c.pfx"));
            System.IO.Directory.Delete(pasta, true);
            string arquivo = EvneNex.Model.clsGeralBM.RetornaDiretorioBase().Replace('\\', '/').TrimEnd('/') + "/file95900000.pfx";
            System.IO.File.Delete(arquivo);
            var wsLinear = WSLinearHabilitado();
            Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_uf) values ('959', 'LOJA 959', 'LOJA 959', '95900000000159', 'SP')");
            using (var conexao = DBHelper.ConexaoBD())
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = "replace into empresa_cert (emp_codigo, cer_pass, cer_a1) values (959, '', @a1)";
                var a1 = comando.CreateParameter();
                a1.ParameterName = "@a1";
                a1.Value = pfx;
                comando.Parameters.Add(a1);
                comando.ExecuteNonQuery();
            }
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.RecuperaCertificado>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(pfx, System.IO.File.ReadAllBytes(arquivo));
            }
            finally
            {
                wsLinear();
                System.IO.File.Delete(arquivo);
                Sql("delete from empresa_cert where emp_codigo = 959");
                Sql("delete from empresa where emp_codigo = '959'");
            }
        }

        [Fact]
        public void WSLinear_ProtocolosGED_GravaODocumentoDoProtocoloEntregueNaNotaDoMes()
        {
            // Job 87 runs the API's GED step in-process: for each store with RENNETRA on, a token
            // from the GED, then each note of the month waiting on its protocol (StatusGED 1) is
            // asked for; status 5 marks it delivered (2) under the document id returned.
            using (var ged = new ServidorLocal(c => c.EndsWith("token-api")
                ? "{\"content\":{\"token\":\"tk945\",\"validoAte\":\"2099-01-01T00:00:00\"}}"
                : "{\"content\":{\"status\":5,\"documentoId\":945777}}"))
            {
                var wsLinear = WSLinearHabilitado();
                Sql("delete from integracao where filial = 945");
                Sql($"insert into integracao (dtimplantacao, nome_integracao, filial, base_url, habilitado, username, pwd) values (curdate(), 'RENNETRA', 945, '{ged.BaseUrl}', 1, 'ged945', 'senha945')");
                // token and observacao stay NULL, as the insert leaves them.
                string tabela = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(DateTime.Now);
                Sql($"delete from {tabela} where loja = 945");
                Sql($"insert into {tabela} (loja, chavenfe, StatusGED, idged) values (945, '35261294500000000191650010000009451000009450', 1, 9451)");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.WSLinear.ProcessarProtocolosGED>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Contains(ged.Recebidas, r => r.Caminho.EndsWith("/protocolos-entregas/9451") && r.Autorizacao == "tk945");
                    Assert.Equal(2, Convert.ToInt32(Valor($"select StatusGED from {tabela} where loja = 945")));
                    Assert.Equal(945777L, Convert.ToInt64(Valor($"select idged from {tabela} where loja = 945")));
                }
                finally
                {
                    wsLinear();
                    Sql("delete from integracao where filial = 945");
                    Sql($"delete from {tabela} where loja = 945");
                }
            }
        }

        [Fact]
        public void CresceVendas_ExportaVendasTotal_EnviaOTotalDeOntemEGravaOControle()
        {
            var ontem = DateTime.Today.AddDays(-1);
            string tabela = $"log931venda{ontem:MMyy}";
            using (var api = new ServidorLocal(c => "{}"))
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
        public void IDever_ExportaCupons_EnviaOCupomDeHojeComItensEPagamentoEGravaOControle()
        {
            // Job 120: today's receipts of the store (PDV logs of sales, SAT and payments) go to
            // iDever's "cupons" route with the app credentials, and the control moves past them.
            var hoje = DateTime.Today;
            string venda = $"log941venda{hoje:MMyy}", cfe = $"log941cfe{hoje:yyMM}", fin = $"log941fin{hoje:yyMM}";
            using (var api = new ServidorLocal(c => "{\"statusCode\":200,\"message\":\"OK\",\"data\":[{}]}"))
            {
                Integracao("IDEVER", 16, 941, api.BaseUrl, "1");
                foreach (var t in new[] { venda, cfe, fin }) Sql($"drop table if exists {t}");
                Sql($"create table {venda} (cupom varchar(6), loja varchar(3), caixa varchar(3), data date, hora time, quant decimal(10,3), tipo int, reproccanc int default 0, total decimal(10,2), desconto decimal(10,2) default 0, acrescimo decimal(10,2) default 0, operador int, prunit decimal(10,2), codprod bigint, codbusca varchar(20))");
                Sql($"insert into {venda} (cupom, loja, caixa, data, hora, quant, tipo, total, operador, prunit, codprod, codbusca) values ('000055', '941', '3', curdate(), '00:00:01', 2, 1, 19.80, 7, 9.90, 941001, '7891000941001')");
                Sql($"create table {cfe} (rv varchar(10), caixa varchar(3), num_cfe int, serie varchar(10), cod_mod varchar(3), chv_cfe varchar(60), nr_sat varchar(20), dt_doc date)");
                Sql($"create table {fin} (caixa varchar(3), cupom varchar(6), valorliq decimal(10,2), codigo varchar(3), t_tef varchar(10), data date)");
                Sql($"insert into {fin} values ('3', '55', 19.80, '1', '', curdate())");
                LogTefDoMes();
                Sql("replace into es1p (es1_cod, es1_desc) values (941001, 'CAFE 941')");
                Sql("delete from es1 where es1_cod = 941001");
                Sql("insert into es1 (es1_cod, es1_empresa, es1_um, es1_ativo) values (941001, 941, 'UN', 1)");
                Sql("create table if not exists idever_controle_cuponsdiario (filial int not null primary key, data_ultima_exportacao datetime, possui_erro smallint not null default 0, json_envio mediumtext, json_resposta mediumtext)");
                Sql("delete from idever_controle_cuponsdiario where filial = 941");
                // The mapper is built once per process (ZenriVan.Setup), bound to the container that
                // first asked for it (another test's API host may be gone by now): build it again for
                // the monitor's container.
                typeof(ZenriVan.Setup).GetProperty("_mapper", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).SetValue(null, null);
                string enviados = $"idever{hoje:MMyy}_cupons_enviados";
                if (BaseModel.TabelaExiste(enviados)) Sql($"delete from {enviados} where loja = 941");
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.iDever.ExportaCupons>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho.Contains("/cupons?"));
                    Assert.Contains("CAFE 941", envio.Corpo);
                    Assert.Contains("19.8", envio.Corpo);
                    Assert.Equal(hoje.AddSeconds(2), Convert.ToDateTime(Valor("select data_ultima_exportacao from idever_controle_cuponsdiario where filial = 941")));
                    Assert.Equal("55", Valor($"select cupom from {enviados} where loja = 941 and caixa = 3"));
                }
                finally
                {
                    foreach (var t in new[] { venda, cfe, fin }) Sql($"drop table if exists {t}");
                    Sql($"delete from {enviados} where loja = 941");
                    Sql("delete from es1 where es1_cod = 941001");
                    Sql("delete from es1p where es1_cod = 941001");
                    Sql("delete from integracao where filial = 941");
                }
            }
        }

        [Fact]
        public void Demander_AtualizaVendedores_GravaOsVendedoresDaFilialDoCnpjDevolvido()
        {
            // Job 78 asks the Demander host (DEMANDER_HOST points it here) for the salesman count of
            // the monitor's CNPJ and keeps each answer under the branch of the CNPJ returned.
            using (var api = new ServidorLocal(c => "[{\"company_id\":\"94300000000191\",\"salesman_count\":7}]"))
            {
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc) values ('943', 'LOJA 943', 'LOJA 943', '94300000000191')");
                Sql("delete from control_sallesman where id_branch = 943");
                Environment.SetEnvironmentVariable("DEMANDER_HOST", new Uri(api.BaseUrl).Authority);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.Demander.AtualizaVendedores>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);
                    Assert.Contains(api.Recebidas, r => r.Metodo == "GET" && r.Caminho.StartsWith("/api/v1/customer_salesman_count/"));
                    Assert.Equal(7, Convert.ToInt32(Valor("select count_sallesman from control_sallesman where id_branch = 943")));
                }
                finally
                {
                    Environment.SetEnvironmentVariable("DEMANDER_HOST", null);
                    Sql("delete from control_sallesman where id_branch = 943");
                    Sql("delete from empresa where emp_codigo = '943'");
                }
            }
        }

        [Fact]
        public void Napp_ApuraAVendaDoCupomDoLogDoPdvNoResumoDaNapp()
        {
            // Job 72 calls the NAPP routine: the SmartMob summaries are rebuilt from every store's
            // PDV logs of the last three months (sales, payments), and the NAPP summary gives one
            // line per receipt (register-receipt) with its net total and time.
            // The routines come from the monitor's start (CriarTriggers); here only the NAPP ones
            // are made, without the tables' triggers, which the other tests' rows would fire.
            if (!global::MideZo.Util.ExisteProcedure("sm_Proc_Executa_Rotinas_Napp"))
            {
                global::MideZo.MysqlTriggers.CriarProcedureSmartMobAtuaResVendaFinalizadoras();
                global::MideZo.MysqlTriggers.CriarProcedureSmartMobAtuaResVendaProdutos(1);
                global::MideZo.MysqlTriggers.CriarProcedureSmartMobAtuaResVendaProdutos(2);
                global::MideZo.MysqlTriggers.CriarProcedureSmartMobExecutaRotinas();
                global::MideZo.MysqlTriggers.CriarProcedureNappExecutaRotinas();
            }
            var hoje = DateTime.Today;
            string venda = $"log950venda{hoje:MMyy}", fin = $"log950fin{hoje:yyMM}";
            Sql($"drop table if exists {venda}");
            Sql($"drop table if exists {fin}");
            Sql($"create table {venda} (cupom varchar(6), loja varchar(3), caixa varchar(3), data date, hora time, item int, codprod bigint, codbusca varchar(14), quant decimal(12,3), total decimal(12,2), desconto decimal(12,2), prunit decimal(12,2), es1_prcompra decimal(12,3), es1_prcusto decimal(12,3), cmv decimal(12,3), margem decimal(12,3), tributo varchar(3), promo int, es1_piscofins smallint, tipo int, reproccanc int default 0)");
            Sql($"insert into {venda} (cupom, loja, caixa, data, hora, item, codprod, codbusca, quant, total, desconto, prunit, es1_prcompra, es1_prcusto, cmv, margem, tributo, promo, es1_piscofins, tipo) values ('950', '950', '2', curdate(), '10:15:00', 1, 950001, '7891000950001', 3, 30, 2, 10, 6, 6.5, 6.5, 30, 'T18', 0, 1, 1)");
            Sql($"create table {fin} (caixa varchar(3), cupom varchar(6), data date, hora time, codigo varchar(2), descricao varchar(20), valor decimal(12,2), valorliq decimal(12,2), operador int, tipo int)");
            Sql($"insert into {fin} values ('2', '950', curdate(), '10:15:00', '1', 'DINHEIRO', 28, 28, 7, 3)");
            try
            {
                var linha = Executar<global::MideZo.Modules.Processamentos.NAPP.ProcessaVendas>();
                Assert.False(linha.PossuiErro, linha.MensagemErro);
                Assert.Equal(28m, Convert.ToDecimal(Valor("select total_venda from sm_view_vendasnapp where empresa = 950 and id_venda = '2-000000950'")));
                Assert.Equal(hoje.AddHours(10).AddMinutes(15), Convert.ToDateTime(Valor("select data from napp_resumo_vendas where empresa = 950 and id_venda = '2-000000950'")));
            }
            finally
            {
                Sql($"drop table if exists {venda}");
                Sql($"drop table if exists {fin}");
                foreach (var t in new[] { "sm_resumo_vendas_produtos", "sm_resumo_vendas_produtos_cancelados", "sm_resumo_vendas_finalizadoras" })
                    if (BaseModel.TabelaExiste(t)) Sql($"delete from {t} where empresa = 950");
            }
        }

        [Fact]
        public void MixFiscal_EnviaOXmlDaNotaDeOntemEGravaOEnvioDoDia()
        {
            // Job 121: for each store group with INTEGRACAO_FISCAL = 2, each day since the last
            // send up to yesterday: the store's transmitted invoices of the week have their XML
            // (gzip) posted to MixFiscal (MIXFISCAL_HOST points it here), each key is kept as
            // sent, and the day is recorded.
            var ontem = DateTime.Today.AddDays(-1);
            string chave = "35261294900000000191550010009490011009490015";
            string xml = "<NFe><infNFe Id=\"NFe" + chave + "\"><emit>LOJA 949</emit></infNFe></NFe>";
            string gzip;
            using (var saida = new System.IO.MemoryStream())
            {
                using (var zip = new System.IO.Compression.GZipStream(saida, System.IO.Compression.CompressionMode.Compress))
                {
                    var bytes = System.Text.Encoding.UTF8.GetBytes(xml);
                    zip.Write(bytes, 0, bytes.Length);
                }
                gzip = Convert.ToBase64String(saida.ToArray());
            }
            using (var api = new ServidorLocal(c => "{}"))
            {
                Sql("insert into integracaomixfiscal (dias, envioxml) values (60, 1)");
                var integracao = Convert.ToInt64(Valor("select max(id) from integracaomixfiscal"));
                Sql("replace into empresa (emp_codigo, emp_razao, emp_fantasia, emp_perfilfigura) values ('949', 'LOJA 949', 'LOJA 949', 949)");
                Sql("replace into parametro (empresa, pr_chave, pr_valor) values (949, 'INTEGRACAO_FISCAL', '2')");
                Sql("delete from fa7 where fa7_empresa = 949");
                Sql($"insert into fa7 (fa7_num, fa7_serie, fa7_modelo, fa7_empresa, fa7_emis, fa7_status, nfe_transmitida, nfe_chave) values (949001, '1', '55', 949, '{ontem:yyyy-MM-dd}', 'A', 1, '{chave}')");
                Sql("delete from nfelog where fa7_empresa = 949");
                Sql($"insert into nfelog (fa7_num, fa7_serie, fa7_modelo, fa7_empresa, fa7_emis, arquivoxml) values (949001, '1', '55', 949, '{ontem:yyyy-MM-dd}', '{gzip}')");
                Sql($"delete from mxf_envio_xml_nfe where chavenfe = '{chave}'");
                Sql("delete from mxf_envio_xml where es1_empresa = 949");
                Environment.SetEnvironmentVariable("MIXFISCAL_HOST", new Uri(api.BaseUrl).Authority);
                try
                {
                    var linha = Executar<global::MideZo.Modules.Processamentos.MixFiscal.MixFiscalEnvioXML>();
                    Assert.False(linha.PossuiErro, linha.MensagemErro);

                    var envio = api.Recebidas.Single(r => r.Caminho == "/v1/coletor/xml");
                    Assert.Equal("POST", envio.Metodo);
                    Assert.Contains("LOJA 949", envio.Corpo);
                    Assert.NotNull(Valor($"select dataenvio from mxf_envio_xml_nfe where chavenfe = '{chave}'"));
                    Assert.Equal(ontem, Convert.ToDateTime(Valor("select max(data) from mxf_envio_xml where es1_empresa = 949")));
                }
                finally
                {
                    Environment.SetEnvironmentVariable("MIXFISCAL_HOST", null);
                    Sql($"delete from integracaomixfiscal where id = {integracao}");
                    Sql("delete from parametro where empresa = 949 and pr_chave = 'INTEGRACAO_FISCAL'");
                    Sql("delete from fa7 where fa7_empresa = 949");
                    Sql("delete from nfelog where fa7_empresa = 949");
                    Sql($"delete from mxf_envio_xml_nfe where chavenfe = '{chave}'");
                    Sql("delete from mxf_envio_xml where es1_empresa = 949");
                    Sql("delete from empresa where emp_codigo = '949'");
                }
            }
        }

        [Fact]
        public void MercaFacil_ExportaOperadores_EnviaOsOperadoresDaLojaComTokenEGravaOControle()
        {
            using (var api = new ServidorLocal(c => "{\"success\":true}"))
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
