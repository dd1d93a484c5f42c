/*
 * Reads active branches and their registers from the CONTROLE database, then reconciles the sale
 * log against the CF-e log and its PIS, tax and rejection logs, by day and register or by coupon.
 * ExecutarAnaliseVendasAsync validates its input and runs a batch of DROP/CREATE statements from
 * the Construir* builders. It then runs a second batch that finds sales without a CF-e, and
 * finally a LEFT JOIN query whose rows MapearResultadoAnalise turns into results that
 * CalcularTotalizadoresAsync can sum. ObterDetalheAnaliseAsync follows the same pattern per coupon
 * for one day and register, using fixed table names that each call drops and recreates. Work
 * tables are ordinary CREATE TABLE tables, so they outlive each connection block, and later
 * queries on new connections read them. Every Task-returning method does its work synchronously
 * and returns an already-completed task.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows.Forms;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using CydeRo.Interfaces;

namespace CydeRo.Model.AnaliseVendas
{
    /// <summary>
    /// Implementação do repositório de análise de vendas
    /// </summary>
    public class AnaliseVendasRepository : IAnaliseVendasRepository
    {
        /// <summary>
        /// Obtém todas as filiais ativas
        /// </summary>
        /// <returns>Lista de filiais ativas</returns>
        public async Task<IEnumerable<Filial>> ObterFiliaisAtivasAsync()
        {
            // The catch logs the message with the class and method names, then uses a bare throw
            // so the caller still gets the original exception with its stack trace; the other
            // public methods use the same pattern.
            try
            {
                List<Filial> filiais = new List<Filial>();
                
                // The connection is opened in a using block, so it is disposed even when the read
                // throws.
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                {
                    // Only rows with emp_ativa = 1 are read, in code order, and only the code
                    // column is taken from empresa.
                    using (var reader = DBHelper.RecuperaReader("SELECT emp_codigo FROM empresa WHERE emp_ativa = 1 ORDER BY emp_codigo", conexao))
                    {
                        while (reader.Read())
                        {
                            // A NULL emp_codigo would make Convert.ToInt32 throw, which the catch
                            // below logs and rethrows.
                            int codigo = Convert.ToInt32(reader["emp_codigo"]);
                            // The display name is built from the code with three-digit zero
                            // padding: code 5 gives "Filial 005", while code 1234 gives "Filial
                            // 1234" because padding never truncates.
                            Filial filial = new Filial(codigo, $"Filial {codigo:000}");
                            filiais.Add(filial);
                        }
                    }
                }
                
                // The list is complete before Task.FromResult wraps it, so the query has already
                // run by the time the caller awaits.
                return await Task.FromResult(filiais);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao obter filiais ativas: {ex.Message}", "AnaliseVendasRepository", "ObterFiliaisAtivasAsync");
                throw;
            }
        }

        /// <summary>
        /// Obtém os caixas de uma filial específica
        /// </summary>
        /// <param name="codigoFilial">Código da filial</param>
        /// <returns>Lista de caixas da filial</returns>
        public async Task<IEnumerable<Caixa>> ObterCaixasPorFilialAsync(int codigoFilial)
        {
            try
            {
                // Zero or negative codes raise ArgumentException before any connection opens; the
                // catch logs and rethrows it like a database error.
                ValidarCodigoFilial(codigoFilial);
                
                List<Caixa> caixas = new List<Caixa>();
                
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                {
                    // Only cadecf rows of tipo 3 for this branch are listed, ordered by register
                    // number.
                    string sql = "SELECT caixa FROM cadecf WHERE filial = " + codigoFilial.ToString() + " and tipo = 3 ORDER BY caixa";
                    using (var reader = DBHelper.RecuperaReader(sql, conexao))
                    {
                        while (reader.Read())
                        {
                            int numeroCaixa = Convert.ToInt32(reader["caixa"]);
                            // Every register is created with the third argument set to true,
                            // because cadecf is not asked for any status column here.
                            Caixa caixa = new Caixa(numeroCaixa, codigoFilial, true); // Assumir ativo por padrão
                            caixas.Add(caixa);
                        }
                    }
                }
                
                return await Task.FromResult(caixas);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao obter caixas da filial {codigoFilial}: {ex.Message}", "AnaliseVendasRepository", "ObterCaixasPorFilialAsync");
                throw;
            }
        }

        /// <summary>
        /// Executa análise de vendas CFe vs RV
        /// </summary>
        /// <param name="dataInicio">Data de início</param>
        /// <param name="dataFim">Data de fim</param>
        /// <param name="codigoFilial">Código da filial</param>
        /// <param name="caixasSelecionados">Caixas selecionados</param>
        /// <param name="apenasPendentes">Exibir apenas pendências</param>
        /// <param name="progressBar">Barra de progresso</param>
        /// <param name="lblProgress">Label de progresso</param>
        /// <returns>Resultados da análise</returns>
        public async Task<IEnumerable<AnaliseVendasResultado>> ExecutarAnaliseVendasAsync(
            DateTime dataInicio, 
            DateTime dataFim, 
            int codigoFilial, 
            IEnumerable<int> caixasSelecionados, 
            bool apenasPendentes,
            ProgressBar progressBar,
            Label lblProgress)
        {
            try
            {
                // Validation runs before any work table is touched, so a reversed range, a bad
                // branch or an empty register list fails without database work.
                ValidarParametrosAnalise(dataInicio, dataFim, codigoFilial, caixasSelecionados);
                
                List<AnaliseVendasResultado> resultados = new List<AnaliseVendasResultado>();
                // The register numbers become a comma list for the SQL IN clauses, e.g. {3, 7}
                // gives "3,7"; validation guarantees at least one number, so the IN list is never
                // empty.
                string caixasString = string.Join(",", caixasSelecionados);

                // Criar tabelas temporárias e executar análise
                using (TabelaTemporaria tabDatas = new TabelaTemporaria("datas"))
                using (TabelaTemporaria tabVendaRes = new TabelaTemporaria("vendares"))
                using (TabelaTemporaria tabCfeRes = new TabelaTemporaria("cferes"))
                using (TabelaTemporaria tabWsRej = new TabelaTemporaria("wsrej"))
                using (TabelaTemporaria tabCfePis = new TabelaTemporaria("cfepis"))
                using (TabelaTemporaria tabCfeTrib = new TabelaTemporaria("cfetrib"))
                using (TabelaTemporaria tabTempAnaliseVenda = new TabelaTemporaria("temp_analise_venda"))
                using (TabelaTemporaria tabTempAnaliseCfe = new TabelaTemporaria("temp_analise_cfe"))
                using (TabelaTemporaria tabDivegCfeFaltantes = new TabelaTemporaria("diverg_cfe_faltantes"))
                {
                    // Definir nomes das tabelas temporárias
                    var tabelas = new AnaliseVendasTabelasTemporarias
                    {
                        TabelaDatas = tabDatas,
                        TabelaVendares = tabVendaRes,
                        TabelaCferes = tabCfeRes,
                        TabelaWsrej = tabWsRej,
                        TabelaCfepis = tabCfePis,
                        TabelaCfetrib = tabCfeTrib,
                        TabelaTempAnaliseVenda = tabTempAnaliseVenda,
                        TabelaTempAnaliseCfe = tabTempAnaliseCfe,
                        TabelaDivergCfeFaltantes = tabDivegCfeFaltantes
                    };

                    // Construir e executar consultas
                    var sqls = await CriarTabelasTemporariasAsync(dataInicio, dataFim, codigoFilial, caixasString, tabelas);
                    
                    // Executar consultas de criação de tabelas
                    using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                    {
                        // The six statements from CriarTabelasTemporariasAsync run in list order
                        // on one connection, and each one advances the caller's progress bar by
                        // one step; the caller sets Maximum.
                        foreach (var query in sqls)
                        {
                            // The increment stops at Maximum, because setting ProgressBar.Value
                            // above Maximum throws ArgumentOutOfRangeException.
                            if (progressBar.Value < progressBar.Maximum) 
                                progressBar.Value++;
                            // The label shows "value/maximum", e.g. "4/10"; Refresh repaints it at
                            // once, because the loop runs statements back to back without
                            // yielding.
                            lblProgress.Text = progressBar.Value + "/" + progressBar.Maximum;
                            lblProgress.Refresh();
                           
                            // These statements return no rows; the tables they create stay in the
                            // database for the connections opened below.
                            DBHelper.ExecutaInstrucaoSQL(query, conexao);
                        }
                    }
                    
                    // Construir consultas da tabela de cupons faltantes
                    sqls = ConstruirSqlTabelaCfeFaltantes(dataInicio, dataFim, codigoFilial, caixasString,
                        tabelas.TabelaTempAnaliseVenda.Nome, tabelas.TabelaTempAnaliseCfe.Nome,
                        tabelas.TabelaDivergCfeFaltantes.Nome).ToList();
                    
                    // Executar consultas de criação de tabelas
                    using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                    {
                        // The order matters in this batch: create the empty sale work table,
                        // insert into it, create the CF-e work table, then build the result table
                        // that joins both. The ToList at the call runs the iterator to completion
                        // before this connection opens.
                        foreach (var query in sqls)
                        {
                            // This uses the same capped step as the first batch, so the two
                            // batches advance the bar ten steps in total.
                            if (progressBar.Value < progressBar.Maximum) 
                                progressBar.Value++;
                            lblProgress.Text = progressBar.Value + "/" + progressBar.Maximum;
                            lblProgress.Refresh();
                            
                            // A failure here leaves the earlier work tables in place; the
                            // exception reaches the outer catch.
                            DBHelper.ExecutaInstrucaoSQL(query, conexao);
                        }
                    }
                    
                    // The query is built only after both batches, and it reads just the table
                    // names held in tabelas.
                    string sql = ConstruirConsultaFinal(apenasPendentes, tabelas);

                    // Executar consulta final
                    using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                    {
                        // Every join in the final query is a LEFT JOIN from the dates table, so
                        // there is one row for each generated day and register, even when that
                        // register had no sales and no CF-e.
                        using (var reader = DBHelper.RecuperaReader(sql, conexao))
                        {
                            while (reader.Read())
                            {
                                var resultado = MapearResultadoAnalise(reader);
                                resultados.Add(resultado);
                            }
                        }
                    }
                }

                return await Task.FromResult(resultados);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao executar análise de vendas: {ex.Message}", "AnaliseVendasRepository", "ExecutarAnaliseVendasAsync");
                throw;
            }
        }

        /// <summary>
        /// Calcula os totalizadores dos resultados
        /// </summary>
        /// <param name="resultados">Resultados da análise</param>
        /// <returns>Totalizadores</returns>
        public async Task<TotalizadoresAnalise> CalcularTotalizadoresAsync(IEnumerable<AnaliseVendasResultado> resultados)
        {
            try
            {
                // Null is rejected, but an empty sequence is accepted and gives 0 for all three
                // totals, since Sum over no elements is 0.
                if (resultados == null)
                    throw new ArgumentNullException(nameof(resultados));

                // Each total enumerates resultados again. For example, rows with Valor 100 and 50
                // and EntradaDevolucao 10 and 0 give TotalGeral 150 and TotalEntradaDevolucao 10;
                // TotalLiquido adds each row's CalcularValorLiquido.
                var totalizadores = new TotalizadoresAnalise
                {
                    TotalGeral = resultados.Sum(r => r.Valor),
                    TotalEntradaDevolucao = resultados.Sum(r => r.EntradaDevolucao),
                    TotalLiquido = resultados.Sum(r => r.CalcularValorLiquido())
                };

                return await Task.FromResult(totalizadores);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao calcular totalizadores: {ex.Message}", "AnaliseVendasRepository", "CalcularTotalizadoresAsync");
                throw;
            }
        }

        /// <summary>
        /// Obtém detalhes de uma pendência específica
        /// </summary>
        /// <param name="data">Data da pendência</param>
        /// <param name="codigoFilial">Código da filial</param>
        /// <param name="caixa">Número do caixa</param>
        /// <returns>Detalhes da pendência</returns>
        public async Task<IEnumerable<DetalheCFeVsRvResultado>> ObterDetalheAnaliseAsync(DateTime data, int codigoFilial, int caixa)
        {
            try
            {
                // The register is checked first, so a call with both a bad register and a bad
                // branch reports the register.
                if (caixa <= 0)
                    throw new ArgumentException("Caixa deve ser maior que zero", nameof(caixa));
                ValidarCodigoFilial(codigoFilial);

                List<DetalheCFeVsRvResultado> resultados = new List<DetalheCFeVsRvResultado>();

                // This rebuilds the seven fixed-name detail tables on its own connection; the
                // query below opens a new connection and reads those tables.
                await CriarTabelasTemporariasDetalheAsync(data, codigoFilial, caixa);
                
                // The detail query has no parameters, because the day, register and branch filters
                // were already applied when the tables were built.
                string sqlConsultaFinal = ConstruirConsultaDetalhe();
                
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
                {
                    // The query usually yields one row per reference coupon, but it yields more
                    // when several CF-e share the same rv, because the LEFT JOIN repeats the
                    // coupon for each match.
                    using (var reader = DBHelper.RecuperaReader(sqlConsultaFinal, conexao))
                    {
                        while (reader.Read())
                        {
                            var detalhe = MapearResultadoDetalhe(reader);
                            resultados.Add(detalhe);
                        }
                    }
                }

                return await Task.FromResult(resultados);
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao obter detalhe da análise: {ex.Message}", "AnaliseVendasRepository", "ObterDetalheAnaliseAsync");
                throw;
            }
        }
        /// <summary>
        /// Valida o código da filial
        /// </summary>
        /// <param name="codigoFilial">Código da filial</param>
        private static void ValidarCodigoFilial(int codigoFilial)
        {
            // Zero and negatives are rejected; there is no upper bound.
            if (codigoFilial <= 0)
                throw new ArgumentException("Código da filial deve ser maior que zero", nameof(codigoFilial));
        }

        /// <summary>
        /// Valida parâmetros para análise de vendas
        /// </summary>
        private static void ValidarParametrosAnalise(DateTime dataInicio, DateTime dataFim, int codigoFilial, IEnumerable<int> caixasSelecionados)
        {
            // Equal values describe a one-day range. The comparison includes time of day, but the
            // SQL only ever uses the yyyy-MM-dd part.
            if (dataInicio > dataFim)
                throw new ArgumentException("Data de início deve ser menor ou igual à data de fim");

            ValidarCodigoFilial(codigoFilial);

            // Both null and empty are rejected; Any stops after the first element.
            if (caixasSelecionados == null || !caixasSelecionados.Any())
                throw new ArgumentException("Pelo menos um caixa deve ser selecionado", nameof(caixasSelecionados));
        }

        /// <summary>
        /// Cria tabelas temporárias necessárias para a análise
        /// </summary>
        private async Task<List<string>> CriarTabelasTemporariasAsync(DateTime dataInicio, DateTime dataFim, int codigoFilial, 
            string caixasString, AnaliseVendasTabelasTemporarias tabs)
        {
            // Six independent DROP/CREATE statements are built in the order dates, sales, CF-e,
            // rejections, PIS and tax, each reading a single source table.
            List<string> sqls = new List<string>();
            
            // Only the dates table is filtered by the register list and the range. The other five
            // aggregate per register and day over their whole monthly table, and the final LEFT
            // JOINs from the dates table keep only the requested days and registers.
            sqls.Add(ConstruirSqlTabelaDatas(dataInicio, dataFim, codigoFilial, caixasString, tabs.TabelaDatas.Nome));
            sqls.Add(ConstruirSqlTabelaVendares(dataInicio, dataFim, codigoFilial, tabs.TabelaVendares.Nome));
            sqls.Add(ConstruirSqlTabelaCferes(dataInicio, dataFim, codigoFilial, tabs.TabelaCferes.Nome));
            sqls.Add(ConstruirSqlTabelaWsrej(dataInicio, dataFim, codigoFilial, tabs.TabelaWsrej.Nome));
            sqls.Add(ConstruirSqlTabelaCfepis(dataInicio, dataFim, codigoFilial, tabs.TabelaCfepis.Nome));
            sqls.Add(ConstruirSqlTabelaCfetrib(dataInicio, dataFim, codigoFilial, tabs.TabelaCfetrib.Nome));
            
            // The method contains no await, so it returns a completed task holding the list.
            return sqls;
        }

        /// <summary>
        /// Constrói SQL para tabela de cupons faltantes
        /// </summary>
        private IEnumerable<string> ConstruirSqlTabelaCfeFaltantes(DateTime dataInicio, DateTime dataFim, int codigoFilial, 
            string caixasString, string tabTempAnaliseVenda, string tabTempAnaliseCfe, string tabResultado)
        {
            // Both source names come from dataInicio alone, with month and year in opposite order:
            // branch 7 gives "log007venda" followed by MMyy and "log007cfe" followed by yyMM.
            string tabelaLogVenda = $"log{codigoFilial:000}venda{dataInicio:MMyy}";
            string tabelaLogCfe = $"log{codigoFilial:000}cfe{dataInicio:yyMM}";
           
            // The sale work table is created empty, with one index matching the later join on
            // (data, caixa, cupom) and one matching the grouping on (data, caixa).
            string sql = @"CREATE TABLE " + tabTempAnaliseVenda + @" (
            data DATE,
            caixa INT UNSIGNED,
            cupom INT UNSIGNED,
            INDEX idx_venda_join (data, caixa, cupom), 
            INDEX idx_venda_group (data, caixa)
        );";
            // As an iterator, the method builds each statement only when it is enumerated, in
            // execution order. The next one fills the sale table with non-cancelled sales: a sale
            // is dropped when a logcancel row for the same coupon, register, day and branch has
            // tipocancel 2, and GROUP BY keeps each coupon once.
            yield return sql;

            // Primeira tabela: vendas não canceladas
            yield return $@"
        INSERT INTO {tabTempAnaliseVenda} 
        SELECT v.data, CAST(v.caixa AS UNSIGNED) AS caixa, CAST(v.cupom AS UNSIGNED) AS cupom
        FROM {tabelaLogVenda} v
        LEFT JOIN logcancel c 
            ON c.cupom = v.cupom 
            AND c.caixa = v.caixa 
            AND c.data = v.data 
            AND c.empresa = {codigoFilial} 
            AND c.tipo <> 2
        WHERE 
            (c.tipocancel IS NULL OR c.tipocancel <> 2) 
            AND (c.tipo IS NULL OR c.tipo <> 2)
            AND v.data between '{dataInicio:yyyy-MM-dd}' AND '{dataFim:yyyy-MM-dd}'
            AND v.caixa IN ({caixasString})
        GROUP BY v.caixa, v.data, v.cupom";

            // The CF-e work table is created and filled in one statement. A blank rv becomes 0
            // through NULLIF and COALESCE before the unsigned cast, so that CF-e can only match a
            // sale coupon numbered 0.
            sql = $@"CREATE TABLE {tabTempAnaliseCfe} (
            dt_doc DATE,
            caixa INT UNSIGNED,
            num_cfe VARCHAR(50),
            rv INT UNSIGNED,
            cod_sit CHAR(2),
            INDEX idx_cfe_join (dt_doc, caixa, rv)
        ) AS
        SELECT c.dt_doc, CAST(c.caixa AS UNSIGNED) AS caixa, c.num_cfe, CAST(COALESCE(NULLIF(c.rv, ''), 0) AS UNSIGNED) AS rv, c.cod_sit
        FROM {tabelaLogCfe} c
        WHERE c.dt_doc BETWEEN '{dataInicio:yyyy-MM-dd}' AND '{dataFim:yyyy-MM-dd}' and c.caixa in ({caixasString})";
            yield return sql;

            // Only sales with no CF-e on the same day and register with rv equal to the coupon
            // pass the WHERE, and each surviving (data, caixa) pair gets one row flagged 1. For
            // example, coupons 10 and 11 with only a CF-e for rv 10 give one row, while a fully
            // matched day gives no row.
            sql = @"
        CREATE TABLE " + tabResultado + @" AS
        SELECT v.data, v.caixa,
            MAX(CASE 
                WHEN c.num_cfe IS NULL OR c.cod_sit = '05' THEN 1
                ELSE 0 
            END) AS diverg_cfe_faltante
        FROM " + tabTempAnaliseVenda + @" v
        LEFT JOIN " + tabTempAnaliseCfe + @" c ON c.dt_doc = v.data AND c.caixa = v.caixa AND c.rv = v.cupom
        WHERE c.dt_doc IS null
        GROUP BY v.data, v.caixa
        ORDER BY v.data, v.caixa";

            // The final query joins this result by data and caixa and reads a missing row as 0.
            yield return sql;
        }
        #region Construção de SQLs

        /// <summary>
        /// The cross join of three digit sets gives offsets 0 to 999, so at most 1000 days are
        /// generated; each day pairs with every cadecf row of this branch in the register list. For
        /// example, a three-day range with registers 3 and 7 gives six rows.
        /// </summary>
        private string ConstruirSqlTabelaDatas(DateTime dataInicio, DateTime dataFim, int codigoFilial, string caixasString, string tabDatas)
        {
            // The DROP IF EXISTS comes first so that a table already using this name does not make
            // the CREATE fail.
            return $@"
                DROP TABLE IF EXISTS {tabDatas};
                CREATE TABLE {tabDatas} AS
                SELECT 
                  DATE_ADD('{dataInicio:yyyy-MM-dd}', INTERVAL n DAY) AS data,
                  CAST(c.caixa AS UNSIGNED) AS caixa
                FROM (
                  SELECT a.N + b.N * 10 + c.N * 100 AS n
                  FROM 
                    (SELECT 0 AS N UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4
                     UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) a,
                    (SELECT 0 AS N UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4
                     UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) b,
                    (SELECT 0 AS N UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4
                     UNION ALL SELECT 5 UNION ALL SELECT 6 UNION ALL SELECT 7 UNION ALL SELECT 8 UNION ALL SELECT 9) c
                ) AS numbers
                JOIN cadecf c
                WHERE DATE_ADD('{dataInicio:yyyy-MM-dd}', INTERVAL n DAY) <= '{dataFim:yyyy-MM-dd}' 
                  AND c.caixa IN({caixasString}) 
                  AND filial = {codigoFilial} 
                ORDER BY data, caixa";
        }

        /// <summary>
        /// This counts distinct non-cancelled coupons per register and day over the whole sale
        /// table for dataInicio's month, using the same cancellation rule as the sale work table.
        /// </summary>
        private string ConstruirSqlTabelaVendares(DateTime dataInicio, DateTime dataFim, int codigoFilial, string tabVendaRes)
        {
            string tabelaLog = $"log{codigoFilial:000}venda{dataInicio:MMyy}";
            
            return $@"
                DROP TABLE IF EXISTS {tabVendaRes};
                CREATE TABLE {tabVendaRes} AS
                SELECT v.data, CAST(v.caixa AS UNSIGNED) AS caixa, COUNT(DISTINCT v.cupom) AS quant 
                FROM {tabelaLog} v
                LEFT JOIN logcancel c ON c.cupom = v.cupom AND c.caixa = v.caixa AND c.data = v.data AND c.empresa = {codigoFilial} AND c.tipo <> 2
                WHERE (c.tipocancel IS NULL OR c.tipocancel <> 2) AND (c.tipo IS NULL OR c.tipo <> 2)
                GROUP BY v.caixa, v.data 
                ORDER BY v.data";
        }

        /// <summary>
        /// Per register and day this gives the summed CF-e value, the CF-e count, and the value of
        /// CF-e with nfe_devol = 1 as ent_devolucao; three CF-e of 10, 20 and 30 with the last one
        /// flagged give valor 60, quant 3 and ent_devolucao 30.
        /// </summary>
        private string ConstruirSqlTabelaCferes(DateTime dataInicio, DateTime dataFim, int codigoFilial, string tabCfeRes)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{dataInicio:yyMM}";
            
            return $@"
                DROP TABLE IF EXISTS {tabCfeRes};
                CREATE TABLE {tabCfeRes} AS
                SELECT c.dt_doc, CAST(c.caixa AS UNSIGNED) AS caixa, SUM(c.vl_cfe) valor, COUNT(c.caixa) AS quant, SUM(case when nfe_devol = 1 then c.vl_cfe ELSE 0 END) AS ent_devolucao 
                FROM {tabelaLog} c  
                GROUP BY c.caixa, c.dt_doc 
                ORDER BY dt_doc";
        }

        /// <summary>
        /// The WHERE keeps only files with status_arq 5 for this loja, so quant_rej counts rejected
        /// files and total_rej sums their vlrNFCe; the table name uses MMyy, like the sale log.
        /// </summary>
        private string ConstruirSqlTabelaWsrej(DateTime dataInicio, DateTime dataFim, int codigoFilial, string tabWsRej)
        {
            string tabelaLog = $"wslinear{dataInicio:MMyy}_arqs";
            
            return $@"
                DROP TABLE IF EXISTS {tabWsRej};
                CREATE TABLE {tabWsRej} AS
                SELECT w.data, CAST(w.caixa AS UNSIGNED) AS caixa, COUNT(w.status_arq) quant_rej, 
                       SUM(CASE WHEN w.status_arq = 5 THEN w.vlrNFCe ELSE 0 END) AS total_rej 
                FROM {tabelaLog} w 
                WHERE w.status_arq = 5 AND loja = {codigoFilial} 
                GROUP BY w.caixa, w.data 
                ORDER BY data";
        }

        /// <summary>
        /// Per register and day this counts distinct CF-e numbers and sums vl_opr as vlr_pis; the
        /// final query compares that sum with the CF-e total valor.
        /// </summary>
        private string ConstruirSqlTabelaCfepis(DateTime dataInicio, DateTime dataFim, int codigoFilial, string tabCfePis)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{dataInicio:yyMM}pis";
            
            return $@"
                DROP TABLE IF EXISTS {tabCfePis};
                CREATE TABLE {tabCfePis} AS
                SELECT v.dt_doc, CAST(v.caixa AS UNSIGNED) AS caixa, COUNT(DISTINCT v.num_cfe) AS quant, SUM(vl_opr) AS vlr_pis 
                FROM {tabelaLog} v 
                GROUP BY v.caixa, v.dt_doc 
                ORDER BY v.dt_doc";
        }

        /// <summary>
        /// This is the same aggregation over the trib table, giving vlr_trib for the tax
        /// comparison.
        /// </summary>
        private string ConstruirSqlTabelaCfetrib(DateTime dataInicio, DateTime dataFim, int codigoFilial, string tabCfeTrib)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{dataInicio:yyMM}trib";
            
            return $@"
                DROP TABLE IF EXISTS {tabCfeTrib};
                CREATE TABLE {tabCfeTrib} AS
                SELECT v.dt_doc, CAST(v.caixa AS UNSIGNED) AS caixa, COUNT(DISTINCT v.num_cfe) AS quant, SUM(vl_opr) AS vlr_trib 
                FROM {tabelaLog} v 
                GROUP BY v.caixa, v.dt_doc 
                ORDER BY v.dt_doc";
        }

        private string ConstruirConsultaFinal(bool apenasPendentes,  AnaliseVendasTabelasTemporarias tabs)
        {
            // A missing result row counts as 0, the value comparisons treat NULL as 0, and
            // divergente is 1 when any flag is 1; valor 100 with vlr_pis 100 and vlr_trib 98 sets
            // only diverg_trib, so divergente is 1. The PIS, tax and rejection joins use the CF-e
            // row's columns, so without a CF-e row they are NULL too.
            string sql = $@"
                SELECT 
                    case WHEN dv.diverg_cfe_faltante IS NULL or dv.diverg_cfe_faltante = 0 then 0 ELSE 1 END AS diverg_cfe_faltante,
                    CASE WHEN w.total_rej > 0 THEN 1 ELSE 0 END AS diverg_rejeicao,
                    CASE WHEN ifnull(c.valor,0) <> ifnull(p.vlr_pis,0) THEN 1 ELSE 0 END AS diverg_pis,
                    CASE WHEN ifnull(c.valor,0) <> ifnull(t.vlr_trib,0) THEN 1 ELSE 0 END AS diverg_trib,
                    CASE WHEN (case when dv.diverg_cfe_faltante IS NULL or dv.diverg_cfe_faltante = 0 then 0 ELSE 1 end) = 1 OR total_rej > 0 OR ifnull(c.valor,0) <> ifnull(p.vlr_pis,0) OR ifnull(c.valor,0) <> ifnull(t.vlr_trib,0) THEN 1 ELSE 0 END AS divergente,
                    CAST(d.data as DATE) AS data, d.caixa, w.total_rej, v.quant AS quant_venda, c.quant AS quant_cfe, vlr_pis, vlr_trib, c.valor, c.ent_devolucao
                FROM {tabs.TabelaDatas} d
                LEFT JOIN {tabs.TabelaVendares} v ON v.data = d.data AND v.caixa = d.caixa
                LEFT JOIN {tabs.TabelaCferes} c ON c.dt_doc = d.data AND c.caixa = d.caixa
                LEFT JOIN {tabs.TabelaCfepis} p ON c.dt_doc = p.dt_doc AND p.caixa = c.caixa
                LEFT JOIN {tabs.TabelaCfetrib} t ON c.dt_doc = t.dt_doc AND t.caixa = c.caixa
                LEFT JOIN {tabs.TabelaDivergCfeFaltantes} dv ON dv.data = d.data AND dv.caixa = d.caixa
                LEFT JOIN {tabs.TabelaWsrej} w ON w.data = c.dt_doc AND w.caixa = c.caixa ";
            
            // HAVING is used because MySQL lets it refer to the select alias divergente while
            // WHERE cannot; with no GROUP BY, it filters the joined rows.
            if (apenasPendentes)
                sql += " having divergente = 1";
            
            // The ORDER BY is appended after the optional HAVING, keeping the clause order valid
            // in both cases.
            sql += " order by d.data, d.caixa";
            
            return sql;
        }

        #endregion

        #region Mapeamento de Resultados

        /// <summary>
        /// Columns are read by name, and NULL becomes the type's default, so a day with no sales or
        /// CF-e maps to zero counts and values and a NULL total_rej maps to 0.
        /// </summary>
        private AnaliseVendasResultado MapearResultadoAnalise(IDataReader reader)
        {
            return new AnaliseVendasResultado
            {
                Data = GetValueOrDefault<DateTime>(reader, "data"),
                Caixa = GetValueOrDefault<int>(reader, "caixa"),
                Divergente = GetValueOrDefault<int>(reader, "divergente"),
                EntradaDevolucao = GetValueOrDefault<decimal>(reader, "ent_devolucao"),
                TotalRejeitado = GetValueOrDefault<decimal>(reader, "total_rej"),
                QuantidadeVenda = GetValueOrDefault<int>(reader, "quant_venda"),
                QuantidadeCfe = GetValueOrDefault<int>(reader, "quant_cfe"),
                ValorPis = GetValueOrDefault<decimal>(reader, "vlr_pis"),
                ValorTributario = GetValueOrDefault<decimal>(reader, "vlr_trib"),
                Valor = GetValueOrDefault<decimal>(reader, "valor")
            };
        }

        #endregion

        /// <summary>
        /// The seven statements run in list order on one connection. cupom_counts must stay last
        /// because it reads cupons_referencia and cferes_cupons, which the earlier statements
        /// create.
        /// </summary>
        private async Task CriarTabelasTemporariasDetalheAsync(DateTime data, int codigoFilial, int caixa)
        {
            // Criar tabelas temporárias para o detalhe

            List<string> sqls = new List<string>
            {
                ConstruirSqlCuponsReferencia(data, codigoFilial, caixa),
                ConstruirSqlVendaresCupons(data, codigoFilial, caixa),
                ConstruirSqlCferesCupons(data, codigoFilial, caixa),
                ConstruirSqlWsrejCupons(data, codigoFilial, caixa),
                ConstruirSqlCfepisCupons(data, codigoFilial, caixa),
                ConstruirSqlCfetribCupons(data, codigoFilial, caixa),
                ConstruirSqlCountCupons()
            };
            
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.CONTROLE))
            {
                foreach (var sql in sqls)
                {
                    DBHelper.ExecutaInstrucaoSQL(sql, conexao);
                }
            }
            // Awaiting the completed task returns at once; all statements have already run
            // synchronously above.
            await Task.CompletedTask;
        }

        /// <summary>
        /// COUNT(*) over the LEFT JOIN counts matching CF-e per reference coupon. It gives 1 both
        /// when exactly one CF-e has that rv and when none does, and n when n CF-e share it: coupon
        /// 10 with two CF-e gives 2, and coupon 11 with none gives 1.
        /// </summary>
        private string ConstruirSqlCountCupons()
        {
            return $@"
                DROP TABLE if exists cupom_counts;
                CREATE TABLE cupom_counts (
                    data DATE NOT NULL,
                    caixa INT UNSIGNED NOT NULL,
                    cupom INT UNSIGNED NOT NULL,
                    cupom_count INT NOT NULL,
                    PRIMARY KEY (data, caixa, cupom)
                ) AS
                SELECT d.data, d.caixa, d.cupom, COUNT(*) as cupom_count
                FROM cupons_referencia d
                LEFT JOIN cferes_cupons c ON c.dt_doc = d.data AND c.caixa = d.caixa AND c.rv = d.cupom
                GROUP BY d.data, d.caixa, d.cupom";
        }
        /// <summary>
        /// The reference set is the union of sale coupon numbers and CF-e rv values for one
        /// register and day, so a coupon found on either side appears once, and a blank rv appears
        /// as coupon 0.
        /// </summary>
        private string ConstruirSqlCuponsReferencia(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLogVenda = $"log{codigoFilial:000}venda{data:MMyy}";
            string tabelaLogCfe = $"log{codigoFilial:000}cfe{data:yyMM}";
            return $@"
                DROP TABLE IF EXISTS cupons_referencia;
                CREATE TABLE cupons_referencia (
                    data DATE NOT NULL,
                    caixa INT UNSIGNED NOT NULL,
                    cupom INT UNSIGNED NOT NULL,
                    PRIMARY KEY (data, caixa, cupom),
                    INDEX idx_cupons_ref_cupom (cupom)
                ) AS
                SELECT DATA, caixa, cupom
                FROM (
                    SELECT CAST(cupom AS UNSIGNED) AS cupom, CAST(caixa AS UNSIGNED) AS caixa, DATA 
                    FROM {tabelaLogVenda} v  
                    UNION 
                    SELECT CAST(COALESCE(NULLIF(rv, ''), 0) AS UNSIGNED) AS cupom, CAST(caixa AS UNSIGNED) AS caixa, dt_doc AS DATA 
                    FROM {tabelaLogCfe} c
                ) s
                WHERE caixa = {caixa} AND DATA = '{data:yyyy-MM-dd}'
                GROUP BY caixa, DATA, cupom
                ORDER BY DATA, caixa, cupom";
        }

        /// <summary>
        /// This lists each non-cancelled sale coupon of one register and day, using the same
        /// cancellation rule as the summary; quant is always 1, because cupom is part of the
        /// grouping.
        /// </summary>
        private string ConstruirSqlVendaresCupons(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLog = $"log{codigoFilial:000}venda{data:MMyy}";
            return $@"
                DROP TABLE IF EXISTS vendares_cupons;
                CREATE TABLE vendares_cupons (
                    data DATE NOT NULL,
                    caixa INT UNSIGNED NOT NULL,
                    cupom INT UNSIGNED NOT NULL,
                    quant INT NOT NULL,
                    PRIMARY KEY (data, caixa, cupom)
                ) AS
                SELECT v.data, CAST(v.caixa AS UNSIGNED) AS caixa, CAST(v.cupom AS UNSIGNED) AS cupom, COUNT(DISTINCT v.cupom) AS quant 
                FROM {tabelaLog} v
                LEFT JOIN logcancel c 
                       ON c.cupom = v.cupom 
                      AND c.caixa = v.caixa 
                      AND c.data  = v.data 
                      AND c.cupom = v.cupom 
                      AND c.empresa = {codigoFilial}
                      AND c.tipo <> 2
                WHERE (c.tipocancel IS NULL OR c.tipocancel <> 2) AND (c.tipo is null or c.tipo <> 2)
                  AND v.caixa = {caixa} 
                  AND v.data  = '{data:yyyy-MM-dd}'
                GROUP BY v.caixa, v.data, v.cupom
                ORDER BY v.cupom";
        }

        /// <summary>
        /// This lists the CF-e of one register and day. rv can be NOT NULL because COALESCE
        /// replaces a blank with 0, and the two indexes match the detail joins by rv and by
        /// num_cfe.
        /// </summary>
        private string ConstruirSqlCferesCupons(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{data:yyMM}";
            
            return $@"
                DROP TABLE IF EXISTS cferes_cupons;
                CREATE TABLE cferes_cupons (
                    dt_doc DATE NOT NULL,
                    caixa INT UNSIGNED NOT NULL,
                    num_cfe INT UNSIGNED,
                    serie INT UNSIGNED,
                    rv INT UNSIGNED NOT NULL,
                    valor DECIMAL(10,2),
                    nfe_devol VARCHAR(100),
                    cod_sit VARCHAR(10),
                    INDEX idx_cferes_rv (dt_doc, caixa, rv),
                    INDEX idx_cferes_num (dt_doc, caixa, num_cfe)
                ) AS
                SELECT c.dt_doc, CAST(c.caixa AS UNSIGNED) AS caixa, c.num_cfe, CAST(c.serie AS UNSIGNED) AS serie, 
                       CAST(COALESCE(NULLIF(c.rv, ''), 0) AS UNSIGNED) AS rv, c.vl_cfe AS valor, nfe_devol, c.cod_sit 
                FROM {tabelaLog} c
                WHERE c.dt_doc = '{data:yyyy-MM-dd}' AND c.caixa = {caixa}
                ORDER BY rv";
        }

        /// <summary>
        /// Each row is one rejected file of this register and day, so quant_rej is 1 and total_rej
        /// is that file's vlrNFCe, since the WHERE already keeps only status 5.
        /// </summary>
        private string ConstruirSqlWsrejCupons(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLog = $"wslinear{data:MMyy}_arqs";
            
            return $@"
                DROP TABLE IF EXISTS wsrej_cupons;
                CREATE TABLE wsrej_cupons (
                    data DATE NOT NULL,
                    caixa INT UNSIGNED NOT NULL,
                    num_nfce INT UNSIGNED NOT NULL,
                    quant_rej TINYINT NOT NULL,
                    total_rej DECIMAL(10,2) NOT NULL,
                    PRIMARY KEY (data, caixa, num_nfce)
                ) AS
                SELECT w.data, CAST(w.caixa AS UNSIGNED) AS caixa, w.num_nfce AS num_nfce, 
                       CASE WHEN w.status_arq = 5 THEN 1 ELSE 0 END quant_rej, 
                       CASE WHEN w.status_arq = 5 THEN w.vlrNFCe ELSE 0 END AS total_rej 
                FROM {tabelaLog} w 
                WHERE w.status_arq = 5 
                  AND loja = {codigoFilial} 
                  AND DATA = '{data:yyyy-MM-dd}' 
                  AND caixa = {caixa}";
        }

        /// <summary>
        /// PIS rows are grouped per CF-e number, so quant is 1 per row and vlr_pis is the sum of
        /// vl_opr for that CF-e.
        /// </summary>
        private string ConstruirSqlCfepisCupons(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{data:yyMM}pis";
            
            return $@"
                DROP TABLE IF EXISTS cfepis_cupons;
                CREATE TABLE cfepis_cupons (
    dt_doc DATE NOT NULL,
    caixa INT UNSIGNED NOT NULL,
    num_cfe INT UNSIGNED NOT NULL,
    quant INT NOT NULL,
    vlr_pis DECIMAL(10,2),
    PRIMARY KEY (dt_doc, caixa, num_cfe)
) AS
                SELECT v.dt_doc, CAST(v.caixa AS UNSIGNED) AS caixa, v.num_cfe AS num_cfe, 
                       COUNT(DISTINCT v.num_cfe) AS quant, SUM(vl_opr) AS vlr_pis 
                FROM {tabelaLog} v 
                WHERE v.dt_doc = '{data:yyyy-MM-dd}' AND v.caixa = {caixa}
                GROUP BY v.caixa, v.dt_doc, v.num_cfe 
                ORDER BY v.dt_doc";
        }

        /// <summary>
        /// Tax rows are grouped per CF-e number in the same way, giving vlr_trib per CF-e.
        /// </summary>
        private string ConstruirSqlCfetribCupons(DateTime data, int codigoFilial, int caixa)
        {
            string tabelaLog = $"log{codigoFilial:000}cfe{data:yyMM}trib";
            
            return $@"
                DROP TABLE IF EXISTS cfetrib_cupons;
                CREATE TABLE cfetrib_cupons (
                dt_doc DATE NOT NULL,
                caixa INT UNSIGNED NOT NULL,
                num_cfe INT UNSIGNED NOT NULL,
                quant INT NOT NULL,
                vlr_trib DECIMAL(10,2),
                PRIMARY KEY (dt_doc, caixa, num_cfe)
            ) AS
                SELECT v.dt_doc, CAST(v.caixa AS UNSIGNED) AS caixa, v.num_cfe AS num_cfe, 
                       COUNT(DISTINCT v.num_cfe) AS quant, SUM(vl_opr) AS vlr_trib 
                FROM {tabelaLog} v 
                WHERE v.dt_doc = '{data:yyyy-MM-dd}' AND v.caixa = {caixa}
                GROUP BY v.caixa, v.dt_doc, v.num_cfe 
                ORDER BY v.dt_doc";
        }

        /// <summary>
        /// A coupon is flagged missing only when it is a sale, cupom_count is 1, and there is
        /// either no CF-e or the CF-e has cod_sit '05': sale 10 without a CF-e gives 1, sale 10
        /// with one CF-e of cod_sit 05 gives 1, and a coupon found only in the CF-e log gives 0.
        /// </summary>
        private string ConstruirConsultaDetalhe()
        {
            // PIS, tax and rejection rows join through the CF-e number, so a coupon without a CF-e
            // gets no values there. total_rej is wrapped in IFNULL, so it is 0 rather than NULL,
            // and ent_devolucao is nfe_devol cast to unsigned.
            return @"
                SELECT 
                    CASE 
                    WHEN cc.cupom_count = 1 AND (
                            (c.num_cfe IS NULL AND v.cupom IS NOT NULL) OR 
                            (c.num_cfe IS NOT NULL AND v.cupom IS NOT NULL AND c.cod_sit = '05')
                    ) THEN 1
                    ELSE 0 
                    END AS diverg_cfe_faltante,

                    CASE WHEN IFNULL(w.total_rej, 0) > 0 THEN 1 ELSE 0 END AS diverg_rejeicao,
                    CASE WHEN IFNULL(c.valor, 0) <> IFNULL(p.vlr_pis, 0) THEN 1 ELSE 0 END AS diverg_pis,
                    CASE WHEN IFNULL(c.valor, 0) <> IFNULL(t.vlr_trib, 0) THEN 1 ELSE 0 END AS diverg_trib,

                    cast(c.nfe_devol AS unsigned) AS ent_devolucao, 
                    CAST(c.cod_sit AS UNSIGNED) AS cod_sit,
                    d.data, d.caixa, IFNULL(w.total_rej, 0) AS total_rej, d.cupom, 
                    c.num_cfe, c.serie, p.vlr_pis, t.vlr_trib, c.valor

                FROM cupons_referencia d
                LEFT JOIN cupom_counts cc ON cc.data = d.data AND cc.caixa = d.caixa AND cc.cupom = d.cupom
                LEFT JOIN vendares_cupons v ON v.data = d.data AND v.caixa = d.caixa AND v.cupom = d.cupom
                LEFT JOIN cferes_cupons c ON c.dt_doc = d.data AND c.caixa = d.caixa AND c.rv = d.cupom
                LEFT JOIN cfepis_cupons p ON c.dt_doc = p.dt_doc AND p.caixa = c.caixa AND c.num_cfe = p.num_cfe
                LEFT JOIN cfetrib_cupons t ON c.dt_doc = t.dt_doc AND t.caixa = c.caixa AND c.num_cfe = t.num_cfe
                LEFT JOIN wsrej_cupons w ON w.data = c.dt_doc AND w.caixa = c.caixa AND w.num_nfce = c.num_cfe
                ORDER BY d.cupom";
        }

        /// <summary>
        /// The nullable helpers keep NULL where a coupon has no CF-e, such as num_cfe, serie and
        /// valor, while the flags and ent_devolucao fall back to 0 through GetValueOrDefault.
        /// </summary>
        private DetalheCFeVsRvResultado MapearResultadoDetalhe(IDataReader reader)
        {
            return new DetalheCFeVsRvResultado
            {
                DivergCfeFaltante = GetValueOrDefault<int>(reader, "diverg_cfe_faltante"),
                DivergRejeicao = GetValueOrDefault<int>(reader, "diverg_rejeicao"),
                DivergPis = GetValueOrDefault<int>(reader, "diverg_pis"),
                DivergTrib = GetValueOrDefault<int>(reader, "diverg_trib"),
                EntDevolucao = GetValueOrDefault<int>(reader, "ent_devolucao"),
                CodSit = GetValueOrDefaultNullable(reader, "cod_sit"),
                Data = GetValueOrDefault<DateTime>(reader, "data"),
                Caixa = GetValueOrDefault<int>(reader, "caixa"),
                TotalRej = GetValueOrDefaultNullableDecimal(reader, "total_rej"),
                NrRv = GetValueOrDefaultNullable(reader, "cupom"),
                NumCFe = GetValueOrDefaultNullable(reader, "num_cfe"),
                Serie = GetValueOrDefaultNullable(reader, "serie"),
                VlrPis = GetValueOrDefaultNullableDecimal(reader, "vlr_pis"),
                VlrTrib = GetValueOrDefaultNullableDecimal(reader, "vlr_trib"),
                Valor = GetValueOrDefaultNullableDecimal(reader, "valor")
            };
        }


        /// <summary>
        /// Extrai valor do reader com tratamento de DBNull
        /// </summary>
        /// <typeparam name="T">Tipo do valor</typeparam>
        /// <param name="reader">Reader do banco</param>
        /// <param name="columnName">Nome da coluna</param>
        /// <returns>Valor ou padrão se for DBNull</returns>
        public static T GetValueOrDefault<T>(IDataReader reader, string columnName)
        {
            // Convert.ChangeType converts between IConvertible types, e.g. a 64-bit count to int;
            // a value outside the target range throws OverflowException, and a non-convertible
            // value throws InvalidCastException.
            object value = reader[columnName];
            return value == DBNull.Value ? default(T) : (T)Convert.ChangeType(value, typeof(T));
        }

        /// <summary>
        /// Extrai valor inteiro nullable do reader
        /// </summary>
        private static int? GetValueOrDefaultNullable(IDataReader reader, string col) =>
            reader[col] == DBNull.Value ? (int?)null : Convert.ToInt32(reader[col]);

        /// <summary>
        /// DBNull becomes null; any other value goes through Convert.ToDecimal, so sums returned as
        /// double or decimal both map.
        /// </summary>
        private static decimal? GetValueOrDefaultNullableDecimal(IDataReader reader, string col) =>
            reader[col] == DBNull.Value ? (decimal?)null : Convert.ToDecimal(reader[col]);


        /// <summary>
        /// This class carries the nine work tables together. The SQL builders take each table's
        /// Nome, while ConstruirConsultaFinal interpolates the objects themselves, so the names
        /// there come from TabelaTemporaria.ToString.
        /// </summary>
        public class AnaliseVendasTabelasTemporarias
        {
            public TabelaTemporaria TabelaDatas { get; set; }
            public TabelaTemporaria TabelaVendares { get; set; }
            public TabelaTemporaria TabelaCferes { get; set; }
            public TabelaTemporaria TabelaWsrej { get; set; }
            public TabelaTemporaria TabelaCfepis { get; set; }
            public TabelaTemporaria TabelaCfetrib { get; set; }
            /// <summary>
            /// The first six tables are filled by CriarTabelasTemporariasAsync; this one and the
            /// next two are filled by the missing-CF-e batch.
            /// </summary>
            public TabelaTemporaria TabelaTempAnaliseVenda { get; set; }
            public TabelaTemporaria TabelaTempAnaliseCfe { get; set; }
            public TabelaTemporaria TabelaDivergCfeFaltantes { get; set; }
        }
    }
}
