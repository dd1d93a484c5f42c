using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using DorveTo.Controllers.Processamentos.PdvLogs;
using DorveTo.Controllers.Processamentos.ProcessamentoRegistros;
using DorveTo.Model.Processamentos;
using EvneNex.DB;
using EvneNex.DTO.Processamentos.ProcessamentoRegistros;
using Xunit;

namespace Linear.Tests.DorveToRotas
{
    /// <summary>
    /// Processing routes of the WSLinear API (PDV log requests, collector import) through their
    /// controllers, on rows seeded in the local MariaDB.
    /// </summary>
    public class RotasProcessamentosTests
    {
        private static void Executa(string sql)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                comando.ExecuteNonQuery();
            }
        }

        private static List<object[]> Linhas(string sql)
        {
            var linhas = new List<object[]>();
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var comando = conexao.CreateCommand())
            {
                comando.CommandText = sql;
                using (var leitor = comando.ExecuteReader())
                    while (leitor.Read())
                    {
                        var valores = new object[leitor.FieldCount];
                        leitor.GetValues(valores);
                        linhas.Add(valores);
                    }
            }
            return linhas;
        }

        [Fact]
        public void PdvLogs_DevolveAsRequisicoesDeLogsPendentesDoCaixa()
        {
            Executa("delete from wslinear_processamento where loja = 924");
            Executa("insert into wslinear_processamento (id, status, loja, caixa, serie, data, num_nfce, rv, tipoproc, situacao, processamento_id, pdv_logs_procs) values " +
                    "(924001, 2, 924, 5, 1, '2025-07-10', 0, 0, 1, 'pedido', 5, '1;3'), " +   // pending log request of checkout 5
                    "(924002, 1, 924, 5, 1, '2025-07-10', 0, 0, 1, 'feito', 5, '1'), " +      // already answered
                    "(924003, 2, 924, 6, 1, '2025-07-10', 0, 0, 1, 'pedido', 5, '2')");       // another checkout

            var pedidos = new PdvLogsController().Get(924, 5);

            var pedido = Assert.Single(pedidos);
            Assert.Equal("1;3", pedido.pdv_logs_procs);
        }

        [Fact]
        public void ImportacaoColetor_LevaOsItensDaVendaParaAColeta()
        {
            Executa("create table if not exists log925venda0725 (empresa int, data date, caixa varchar(3), cupom varchar(6), item varchar(3), tipo int, codprod bigint, codbusca varchar(14), quant decimal(10,3), desconto decimal(10,2), total decimal(10,2))");
            Executa("delete from log925venda0725");
            Executa("delete from coletor_produto where filial = 925");
            Executa("insert into log925venda0725 (empresa, data, caixa, cupom, item, tipo, codprod, codbusca, quant, desconto, total) values " +
                    "(925, '2025-07-10', '002', '000031', '001', 1, 77, '7890000000077', 2, 0, 10), " +
                    "(925, '2025-07-10', '002', '000031', '002', 1, 78, '7890000000078', 1, 1, 6), " +
                    "(925, '2025-07-10', '002', '000031', '003', 2, 79, '7890000000079', 1, 0, 3)");   // tipo 2: not a sold item

            // The stores run Windows in pt-BR, and the quantities are written into the SQL as pt-BR text.
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
            object retorno;
            try
            {
                retorno = new ImportacaoColetorController().inserirdados(new ImportacaoColetorDto
                {
                    dadosImportacaoColetor = new List<DadosImportacaoColetorDto>
                    {
                        new DadosImportacaoColetorDto { Loja = 925, Caixa = 2, RV = 31, Data = new DateTime(2025, 7, 10), ValorTotal = 15 }
                    }
                });
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
            }

            Assert.NotNull(retorno);
            var itens = Linhas("select es1_cod, quantidade, codbarra from coletor_produto where filial = 925 order by es1_cod");
            Assert.Equal(new long[] { 77, 78 }, itens.Select(i => Convert.ToInt64(i[0])).ToArray());
            Assert.Equal(2m, Convert.ToDecimal(itens[0][1]));
            Assert.Equal("7890000000078", itens[1][2]);
        }

        [Fact]
        public void CorrigirDataIncorreta_AcertaADataDaLoja_SemTocarNaDeOutraLoja()
        {
            var mes = new DateTime(2025, 7, 1);
            string ws = new EvneNex.Entities.Vendas.wsLinear_arqs().CriarTabelaWsLinear(mes);
            Executa("create table if not exists log820cfe2507 (caixa int, num_cfe int, dt_doc date, dt_mov date, serie int, rv int, chv_cfe varchar(44))");
            Executa("replace into cadecf (filial, caixa, tipo) values (820, 1, 3), (821, 1, 3)");
            Executa("delete from " + ws + " where loja in (820, 821)");
            // both dated August in July's table: 820's key is of July, 821's of August
            Executa("insert into " + ws + " (loja, caixa, serie, num_nfce, rv, data, datamov, chavenfe) values " +
                    "(820, 1, 1, 5, 5, '2025-08-03', '2025-08-03', '35250782000000000082650010000000051000000051'), " +
                    "(821, 1, 1, 6, 6, '2025-08-03', '2025-08-03', '35250882100000000082650010000000061000000061')");

            new CorrigirDataIncorreta().Executar(new ProcessamentoDados { Loja = 820, datames = mes, TabelaWSLinearArqs = ws, NomeTabelaLogCfe = "log820cfe2507", filtros = new EvneNex.Model.WSFiltros() });

            var datas = Linhas("select loja, data from " + ws + " where loja in (820, 821) order by loja");
            Executa("delete from " + ws + " where loja in (820, 821)");
            Executa("delete from wslinear_processamento where loja = 820");
            Executa("delete from cadecf where filial in (820, 821)");
            Executa("drop table if exists log820cfe2507");
            Assert.Equal(new[] { "820:2025-07-03", "821:2025-08-03" }, datas.Select(d => d[0] + ":" + Convert.ToDateTime(d[1]).ToString("yyyy-MM-dd")).ToArray());
        }

        /// <summary>The request of a maintenance run, as the panel sends it.</summary>
        public class PedidoManutencao { public EvneNex.Model.WSFiltros filtros { get; set; } public object iTipoProc { get; set; } }

        [Fact]
        public void ManutencaoRegistros_LojaQueNaoExiste_TerminaARodada()
        {
            Executa("delete from empresa where emp_codigo = '829'");
            var pedido = new Dictionary<string, object> { ["dadosTX"] = new PedidoManutencao { filtros = new EvneNex.Model.WSFiltros { loja = "829" } }, ["iTipoProc"] = null };

            var rodada = Task.Run(() => DorveTo.Model.MonitorNFCe.TrProcessarDivergencias_WS_LogCFe(pedido));
            bool terminou = rodada.Wait(TimeSpan.FromSeconds(20));
            // stops a run that would go on forever
            DorveTo.Model.MonitorNFCe.bTrExecSinc = false;
            rodada.Wait();

            Assert.True(terminou);
        }
    }
}
