/*
 * Finds NFC-e numbers missing from the issued sequence of one register, store and series, and
 * turns them into ranges using MySQL temporary tables. The parameters chain the methods:
 * CarregarTabelaSaltosTotais lists every missing number, EncontrarSaltosNaoInutilizados drops
 * numbers already voided in cydero_fxinut or issued in extra tables, EncontrarSequenciasSaltos
 * splits what remains into capped blocks of consecutive numbers, and
 * CarregarSaltosSequenciaisEmLacunas reads each block as a WSLacuna. Each step writes its table's
 * name into the next step's SQL. All calls must therefore share one IDbConnection, because a MySQL
 * temporary table is visible only in the session that created it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using EvneNex.DB;
using EvneNex.Model;

namespace EvneNex.Repositories
{
    /// <summary>
    /// Holds no state of its own; every method works only through the connection and table objects
    /// passed in.
    /// </summary>
    internal class InutilizacaoRepository
    {
        /// <summary>
        /// Turns each grouped block into one range from its lowest to its highest number; blocks
        /// {1,2,3}, {4,5} and {7} give 1–3, 4–5 and 7–7, each tagged with the given caixa, filial
        /// and serie.
        /// </summary>
        internal List<WSLacuna> CarregarSaltosSequenciaisEmLacunas(TabelaTemporaria tabSequencias, int caixa, int filial, int serie, IDbConnection conexao)
        {
            List<WSLacuna> lacunas = new List<WSLacuna>();

            try
            {
                // There is no ORDER BY, so the list order is whatever order the server returns the
                // groups in.
                using (IDataReader dr = DBHelper.RecuperaReader(String.Format(@"SELECT MIN(num) inicio, MAX(num) final FROM {0} GROUP BY grupo_quebrado", tabSequencias), conexao))
                {
                    while (dr.Read())
                    {
                        WSLacuna saltoNFCe = new WSLacuna()
                        {
                            iSerieNFCe = serie,
                            nCaixa = caixa,
                            nLojaNFCe = filial,
                            lNumNFCeIni = Convert.ToInt64(dr["inicio"]),
                            lNumNFCeFin = Convert.ToInt64(dr["final"])
                        };

                        lacunas.Add(saltoNFCe);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the caller gets the ranges read so far,
                // possibly an empty list.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return lacunas;
        }

        internal TabelaTemporaria EncontrarSequenciasSaltos(TabelaTemporaria tabSaltosReais, int intervalo, IDbConnection conexao)
        {
            // The table object is created before the try block, so it is returned even if the SQL
            // below fails.
            TabelaTemporaria tabSequencias = new TabelaTemporaria("sequencias", conexao);

            try
            {
                // The input is copied first because MySQL cannot open the same temporary table
                // twice in one statement, and the query below reads it once for the starting value
                // and once for the rows.
                using (TabelaTemporaria tempSaltosReais = new TabelaTemporaria("tabSaltosReais", conexao))
                {
                    DBHelper.ExecutaInstrucaoSQL(String.Format("create temporary table {0} as select * from {1}", tempSaltosReais, tabSaltosReais), false, conexao);

                    // Walks the numbers in ascending order: @rownum expects num to be the previous
                    // number plus 1, and a mismatch resets the counter and starts a new
                    // grupo_quebrado. A run also starts a new grupo_quebrado after intervalo+1
                    // numbers. With intervalo 2 and numbers 1,2,3,4,5,7 the groups are {1,2,3},
                    // {4,5} and {7}. operacoes_ignorar exists only to run these assignments.
                    DBHelper.ExecutaInstrucaoSQL(String.Format("CREATE TEMPORARY TABLE {0} AS ", tabSequencias) +
                                                    "SELECT @rownum:= @rownum + 1 AS rownum, num, IF(@rownum = num, @grupo, @grupo:= @grupo + 1) grupo, IF(@rownum <> num, CONCAT(@rownum:= num,@sequencia:= 0, @grupo_quebrado:= @grupo_quebrado + 1),@rownum) operacoes_ignorar, " +
                                                    String.Format("if(@sequencia >= ({0}+1),CONCAT(@sequencia:= 1,' quebra realizada ',@grupo_quebrado:= @grupo_quebrado + 1,''), @sequencia:= @sequencia + 1) AS sequencia, ", intervalo) +
                                                    "@grupo_quebrado AS grupo_quebrado " +
                                                    String.Format("FROM (SELECT (@rownum:= MIN(num)-1) FROM {0}) a ", tabSaltosReais) +
                                                    "JOIN (SELECT (@grupo:= 1)) b JOIN (SELECT (@sequencia:= 0)) c JOIN (SELECT (@grupo_quebrado:= 1)) d " +
                                                    string.Format("JOIN {0} ", tempSaltosReais) +
                                                    "ORDER BY num", false, conexao);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed; the caller still receives tabSequencias, which
                // may not exist on the server.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return tabSequencias;
        }

        /// <summary>
        /// Narrows the candidate gaps to numbers that still need voiding. First it keeps the
        /// numbers not covered by any NumINI–NumFIM range in cydero_fxinut for this caixa, serie
        /// and filial. Then it removes numbers that appear as issued in any extra table.
        /// </summary>
        internal TabelaTemporaria EncontrarSaltosNaoInutilizados(TabelaTemporaria tabSaltosTotais, int caixa, int loja, int serie, List<string> tabelasWsArqsExtras, IDbConnection conexao)
        {
            TabelaTemporaria tabSaltosReais = new TabelaTemporaria("saltos_reais", conexao);

            try
            {
                string instrucaoSQL = "";
                
                // Etapa 1: Cria a tabela temporária com saltos que não estão inutilizados
                instrucaoSQL = string.Format(@"CREATE TEMPORARY TABLE {0} AS 
                    SELECT n.num
                    FROM {1} n
                    WHERE NOT EXISTS (
                        SELECT 1 
                        FROM cydero_fxinut q 
                        WHERE q.caixa = {2} 
                          AND q.serie = {3} 
                          AND q.filial = {4}
                          AND n.num BETWEEN q.NumINI AND q.NumFIM
                    )",
                    tabSaltosReais, tabSaltosTotais, caixa, serie, loja);

                // NOT EXISTS keeps a number only when no range matches, so overlapping ranges do
                // not produce duplicate rows.
                DBHelper.ExecutaInstrucaoSQL(instrucaoSQL, false, conexao);

                // Cria índice na tabela temporária para otimizar operações futuras
                instrucaoSQL = string.Format("CREATE INDEX idx_num ON {0} (num)", tabSaltosReais);
                // The index on num serves the joins and the DELETE below, which match on num.
                DBHelper.ExecutaInstrucaoSQL(instrucaoSQL, false, conexao);
                
                // Etapa 2: Processa as tabelas extras, se existirem
                if (tabelasWsArqsExtras != null && tabelasWsArqsExtras.Count > 0)
                {
                    // Collects the numbers to remove in a separate table because MySQL does not
                    // allow deleting from a table while reading from the same table in one
                    // statement.
                    using (TabelaTemporaria numerosUsadosParaDeletar = new TabelaTemporaria("saltos_deletes", conexao))
                    {
                        // Cria ou insere na tabela temporária os números usados
                        for (int i = 0; i < tabelasWsArqsExtras.Count; i++)
                        {
                            string tabela = tabelasWsArqsExtras[i];
                            
                            // The first extra table creates saltos_deletes with the shape of its
                            // SELECT, and each later table appends to it. The order therefore
                            // matters: CREATE must run before any INSERT.
                            if (i == 0)
                            {
                                // Primeira iteração cria a tabela
                                instrucaoSQL = string.Format(@"CREATE TABLE {0} AS ", numerosUsadosParaDeletar);
                            }
                            else
                            {
                                // Demais iterações inserem na tabela
                                instrucaoSQL = string.Format(@"INSERT INTO {0} ", numerosUsadosParaDeletar);
                            }
                            
                            // The inner join keeps only numbers that are still candidate gaps, and
                            // num_nfce > 0 excludes zero and negative numbers.
                            instrucaoSQL += string.Format(@"SELECT w.num_nfce as num 
                                FROM {0} AS w 
                                INNER JOIN {1} AS t ON w.num_nfce = t.num 
                                WHERE w.caixa = {2} 
                                  AND w.serie = {3} 
                                  AND w.loja = {4}
                                  AND w.num_nfce > 0",
                                tabela, tabSaltosReais, caixa, serie, loja);
                            
                            DBHelper.ExecutaInstrucaoSQL(instrucaoSQL, false, conexao);
                        }
                        
                        // Remove da tabela de saltos reais os números que já estão em uso
                        instrucaoSQL = string.Format(@"DELETE t FROM {0} t INNER JOIN {1} d ON t.num = d.num", 
                            tabSaltosReais, numerosUsadosParaDeletar);
                        
                        // Repeated numbers in saltos_deletes are harmless, because the join
                        // deletes each matching row only once.
                        DBHelper.ExecutaInstrucaoSQL(instrucaoSQL, false, conexao);
                    }
                }

            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                // Unlike the other methods, this one rethrows after logging, so a failure here
                // stops the caller.
                throw;
            }

            return tabSaltosReais;
        }

        /// <summary>
        /// Lists every number that is missing between consecutive issued numbers in tabelaWsArqs
        /// for this caixa, loja and serie. When extra tables are given, it also lists the numbers
        /// between this table's maximum and the last extra table's minimum.
        /// </summary>
        internal TabelaTemporaria CarregarTabelaSaltosTotais(string tabelaWsArqs, int caixa, int loja, int serie, IDbConnection conexao, List<string> tabelasWsArqsExtras )
        {
            TabelaTemporaria tabSaltosTotais = new TabelaTemporaria("saltos", conexao);

            try
            {
                // Rows are read in descending order so that @prev_num holds the next higher number
                // and gap_size is prev-current-1. For 9 and 5, row 5 gets gap_size 3 and offsets
                // 0–2, giving 6, 7 and 8; row 9 has no predecessor and is dropped. The six digit
                // tables produce offsets 0–999999, so at most one million numbers are listed per
                // gap.
                DBHelper.ExecutaInstrucaoSQL($@"CREATE TEMPORARY TABLE {tabSaltosTotais} AS
                    SELECT num
                    FROM (
                        SELECT 
                            num_atual + 1 + `offset` AS num
                        FROM (
                            SELECT 
                                num_nfce as num_atual,
                                @prev_num as proximo_num,
                                (@prev_num - num_nfce - 1) as gap_size,
                                @prev_num := num_nfce
                            FROM (
                                SELECT num_nfce, (@prev_num := NULL)
                                FROM {tabelaWsArqs}
                                WHERE caixa = {caixa} AND loja = {loja} AND serie = {serie} AND num_nfce > 0
                                ORDER BY num_nfce DESC
                            ) t
                        ) gaps
                        JOIN (
                            SELECT a.n + b.n * 10 + c.n * 100 + d.n * 1000 + e.n * 10000 + f.n * 100000 AS `offset`
                            FROM 
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) a,
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) b,
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) c,
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) d,
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) e,
                                (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) f
                        ) offsets
                        WHERE proximo_num IS NOT NULL 
                          AND gap_size > 0
                          AND `offset` < gap_size
                    ) all_gap_numbers", false, conexao);
                
                // Processa números entre tabelas diferentes
                if (tabelasWsArqsExtras != null && tabelasWsArqsExtras.Count > 0)
                {
                    // Encontra o maior número na tabela atual e o menor da próxima tabela (apenas da última tabela extra)
                    string proximaTabela = tabelasWsArqsExtras.Last();
                    
                    // Bridges the boundary between tables: with a local maximum of 100 and a next
                    // minimum of 104, it inserts 101, 102 and 103. Five digit tables cap this at
                    // 100000 numbers, and a NULL maximum or minimum inserts nothing.
                    DBHelper.ExecutaInstrucaoSQL($@"INSERT INTO {tabSaltosTotais} (num)
                        SELECT num
                        FROM (
                            SELECT 
                                max_num_atual + 1 + `offset` AS num
                            FROM (
                                SELECT 
                                    (SELECT MAX(num_nfce) FROM {tabelaWsArqs} WHERE caixa = {caixa} AND loja = {loja} AND serie = {serie} AND num_nfce > 0) as max_num_atual,
                                    (SELECT MIN(num_nfce) FROM {proximaTabela} WHERE caixa = {caixa} AND loja = {loja} AND serie = {serie} AND num_nfce > 0) as min_num_prox
                            ) ranges
                            JOIN (
                                SELECT a.n + b.n * 10 + c.n * 100 + d.n * 1000 + e.n * 10000 AS `offset`
                                FROM 
                                    (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) a,
                                    (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) b,
                                    (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) c,
                                    (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) d,
                                    (SELECT 0 AS n UNION SELECT 1 UNION SELECT 2 UNION SELECT 3 UNION SELECT 4 UNION SELECT 5 UNION SELECT 6 UNION SELECT 7 UNION SELECT 8 UNION SELECT 9) e
                            ) offsets
                            WHERE min_num_prox IS NOT NULL
                              AND (max_num_atual + 1 + `offset`) < min_num_prox
                        ) between_months", false, conexao);
                }

            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, so the returned table may be partly filled or
                // may not exist.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return tabSaltosTotais;
        }

    }
}
