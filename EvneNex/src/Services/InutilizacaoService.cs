/*
 * Finds numbering gaps in the num_nfce sequence of a branch's monthly table and stores them in a
 * cache table. The month-level PesquisarSaltosNumeracao can read the cache first. Otherwise it
 * resolves the current, previous and next month tables, lists the registers found in the current
 * one, and runs the per-register overload for each on one shared connection, joining the results.
 * The per-register overload chains repository steps, each consuming the previous step's disposable
 * result. The search never writes the cache; only SalvarSaltosNoCache does. Every public method
 * logs exceptions and returns a list instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using EvneNex.DB;
using EvneNex.Entities.Cadastros;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using EvneNex.Repositories;

namespace EvneNex.Services
{
    public class InutilizacaoService
    {
        /// <summary>
        /// Created in the constructor and used only by the per-register overload, which chains its
        /// gap-query steps.
        /// </summary>
        private readonly InutilizacaoRepository _repository;

        public InutilizacaoService()
        {
            _repository = new InutilizacaoRepository();
        }

        /// <summary>
        /// With usarCache true, any cached rows are returned without touching the monthly tables.
        /// An empty cache result falls through to a full search, so a month saved with zero gaps is
        /// searched again each time.
        /// </summary>
        public List<WSLacuna> PesquisarSaltosNumeracao(int filial, DateTime datames, bool usarCache = false)
        {
            var listaLacunas = new List<WSLacuna>();

            try
            {
                if (usarCache)
                {
                    listaLacunas = RecuperarSaltosDoCache(filial, datames);
                    if (listaLacunas.Count > 0)
                        return listaLacunas;
                }

                // Names depend only on month and year (MMyy), so the day of datames is ignored
                // here. For a January datames, AddMonths(-1) yields December of the previous year,
                // and both MM and yy change.
                string tabelaWsRef = NomesTabelaService.TabelaWsArqs(datames.AddMonths(-1));
                string tabelaWsNext = NomesTabelaService.TabelaWsArqs(datames.AddMonths(1));
                string tabelaWsAtual = NomesTabelaService.TabelaWsArqs(datames);

                // Only neighbour tables that exist are passed on. At the edges of the stored
                // history this list may hold one entry or none.
                var tabelasCobertura = new List<string>();
                // This one connection is reused for every register in the loop below.
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Primeiro verifica se a tabela existe
                    if (!DBHelper.TabelaExistente(tabelaWsAtual, conn))
                        return listaLacunas;

                    if (DBHelper.TabelaExistente(tabelaWsRef, conn))
                        tabelasCobertura.Add(tabelaWsRef);
                    if (DBHelper.TabelaExistente(tabelaWsNext, conn))
                        tabelasCobertura.Add(tabelaWsNext);

                    // Each register supplies the loja, codigo and serie that narrow the
                    // per-register search.
                    var listaCaixa = wsLinear_arqs.LocalizarCaixas(tabelaWsAtual, filial, conn);
                    foreach (Caixa caixa in listaCaixa)
                    {
                        var saltos = PesquisarSaltosNumeracao(
                            tabelaWsAtual,
                            caixa.Loja,
                            caixa.Codigo,
                            caixa.Serie,
                            tabelasCobertura,
                            conn
                        );
                        // Results are appended in the order the registers were returned.
                        listaLacunas = listaLacunas.Concat(saltos).ToList();
                    }
                }
            }
            catch (Exception ex)
            {                
                // Gaps gathered before the failure are kept and returned, so the caller may get a
                // partial list.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
            }

            return listaLacunas;
        }

        /// <summary>
        /// Replaces the cached gaps of one branch and month: it creates the table if needed,
        /// deletes the old rows, then inserts one row per gap. A null or empty list leaves that
        /// month with no rows, which RecuperarSaltosDoCache treats as no cache.
        /// </summary>
        public void SalvarSaltosNoCache(int filial, DateTime datames, List<WSLacuna> lacunas)
        {
            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Criar tabela de cache se não existir
                    string sqlCacheTable = @"CREATE TABLE IF NOT EXISTS wslinear_saltos_numeracao_cache (
                        id INT(10) NOT NULL AUTO_INCREMENT,
                        data DATE NOT NULL,
                        loja INT(3) NOT NULL DEFAULT 0,
                        caixa INT(4) NOT NULL DEFAULT 0,
                        serie INT(3) NOT NULL DEFAULT 0,
                        num_inicio BIGINT(20) NOT NULL DEFAULT 0,
                        num_fim BIGINT(20) NOT NULL DEFAULT 0,
                        protocolo VARCHAR(50) NULL DEFAULT NULL,
                        data_pesquisa DATETIME NOT NULL,
                        PRIMARY KEY (id),
                        INDEX idx_data_loja (data, loja),
                        INDEX idx_caixa_serie (caixa, serie, loja)
                    ) ENGINE=MyISAM DEFAULT CHARSET=latin1";
                    // Runs before the DELETE so that the delete also works on the very first save.
                    DBHelper.ExecutaInstrucaoSQL(sqlCacheTable, false, conn);

                    // Limpar dados antigos para este mês/loja
                    string sqlClean = $@"DELETE FROM wslinear_saltos_numeracao_cache 
                        WHERE data = '{datames:yyyy-MM-dd}' AND loja = {filial}";
                    // The key is the full datames date (yyyy-MM-dd), so saving and reading must
                    // pass the same day. A different day of the same month is a different cache
                    // key.
                    DBHelper.ExecutaInstrucaoSQL(sqlClean, false, conn);

                    // Inserir novos dados
                    if (lacunas != null && lacunas.Count > 0)
                    {
                        // Taken once, so every row of this batch shares the same data_pesquisa.
                        DateTime agora = DateTime.Now;
                        foreach (var lacuna in lacunas)
                        {
                            // A null or empty protocolo is stored as SQL NULL. Single quotes are
                            // doubled, so A'B is written as 'A''B'.
                            string protocoloEscaped = string.IsNullOrEmpty(lacuna.protocolo)
                                ? "NULL"
                                : "'" + lacuna.protocolo.Replace("'", "''") + "'";

                            string sqlInsert = $@"INSERT INTO wslinear_saltos_numeracao_cache 
                                (data, loja, caixa, serie, num_inicio, num_fim, protocolo, data_pesquisa)
                                VALUES ('{datames:yyyy-MM-dd}', {lacuna.nLojaNFCe}, {lacuna.nCaixa}, 
                                        {lacuna.iSerieNFCe}, {lacuna.lNumNFCeIni}, {lacuna.lNumNFCeFin}, 
                                        {protocoloEscaped}, '{agora:yyyy-MM-dd HH:mm:ss}')";
                            // Each row is a separate statement. If one fails, the catch stops the
                            // loop, and the old rows are already deleted.
                            DBHelper.ExecutaInstrucaoSQL(sqlInsert, false, conn);
                        }
                    }
                }
            }
            catch (Exception ex)
            {                
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
            }
        }

        /// <summary>
        /// Reads the gaps saved for this exact datames and branch, ordered by caixa, serie and
        /// num_inicio. A missing cache table or any error yields an empty list.
        /// </summary>
        public List<WSLacuna> RecuperarSaltosDoCache(int filial, DateTime datames)
        {
            var lacunas = new List<WSLacuna>();
            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Verificar se a tabela de cache existe
                    if (!DBHelper.TabelaExistente("wslinear_saltos_numeracao_cache", conn))
                        return lacunas;

                    string sql = $@"SELECT caixa, serie, loja, num_inicio, num_fim, protocolo
                        FROM wslinear_saltos_numeracao_cache
                        WHERE data = '{datames:yyyy-MM-dd}' AND loja = {filial}
                        ORDER BY caixa, serie, num_inicio";

                    using (var reader = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                    {
                        while (reader.Read())
                        {
                            lacunas.Add(new WSLacuna
                            {
                                nCaixa = Convert.ToInt32(reader["caixa"]),
                                nLojaNFCe = Convert.ToInt32(reader["loja"]),
                                iSerieNFCe = Convert.ToInt32(reader["serie"]),
                                lNumNFCeIni = Convert.ToInt64(reader["num_inicio"]),
                                lNumNFCeFin = Convert.ToInt64(reader["num_fim"]),
                                protocolo = reader["protocolo"] != DBNull.Value ? reader["protocolo"].ToString() : null
                            });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
            }
            return lacunas;
        }

        /// <summary>
        /// Computes the gaps of one register and series in tabelaWsArqs. The neighbouring tables in
        /// tabelasWsCobertas are passed to the repository steps. The range check before the search
        /// only produces a log entry and does not change the result.
        /// </summary>
        public List<WSLacuna> PesquisarSaltosNumeracao(
            string tabelaWsArqs,
            int filial,
            int caixa,
            int serie,
            List<string> tabelasWsCobertas,
            IDbConnection conexao = null)
        {
            try
            {
                // The start time feeds the slow-search log below, so the measured duration
                // includes the range check.
                DateTime inicio = DateTime.Now;

                // Verificar se o range é razoável
                string sqlCheckRange = $@"SELECT 
                    MAX(num_nfce) - MIN(num_nfce) as range_size,
                    COUNT(*) as total_registros
                    FROM {tabelaWsArqs} 
                    WHERE caixa = {caixa} AND loja = {filial} AND serie = {serie} AND num_nfce > 0";

                using (var readerCheck = DBHelper.RecuperaReader(sqlCheckRange, conexao, -1, CommandBehavior.Default))
                {
                    if (readerCheck.Read())
                    {
                        // With no matching rows, MAX and MIN are NULL and range_size becomes 0.
                        // Numbers 100 to 350 give 250.
                        long rangeSize = readerCheck["range_size"] != DBNull.Value ? Convert.ToInt64(readerCheck["range_size"]) : 0;
                        int totalReg = readerCheck["total_registros"] != DBNull.Value ? Convert.ToInt32(readerCheck["total_registros"]) : 0;

                        // Log se o range for muito grande (indicando possível problema de dados)
                        if (rangeSize > 1000000) // Mais de 1 milhão de range
                        {
                            // A range above one million is only logged; the search below still
                            // runs.
                            Util.CriarLog(
                                $"Range muito grande detectado: {rangeSize:N0} números, {totalReg:N0} registros. " +
                                $"Caixa={caixa}, Loja={filial}, Serie={serie}",
                                "", "", false, false, false, false, TipoLog.WSlinear);
                        }
                    }
                }

                // The nested usings keep each step's result alive until the next step has read it.
                // Each result is disposed in reverse order after the gaps are loaded.
                using (var tempSaltosTotais = _repository.CarregarTabelaSaltosTotais(
                    tabelaWsArqs, caixa, filial, serie, conexao, tabelasWsCobertas))
                {
                    // Encontrar saltos que não estão inutilizados
                    using (var tempSaltosNaoInutilizados = _repository.EncontrarSaltosNaoInutilizados(
                        tempSaltosTotais, caixa, filial, serie, tabelasWsCobertas, conexao))
                    {
                        // Encontrar sequências de saltos
                        using (var tempSequenciaSaltos = _repository.EncontrarSequenciasSaltos(
                            tempSaltosNaoInutilizados, 1000, conexao))
                        {
                            // The gaps are materialised here, before the temporary results above
                            // are disposed.
                            var lacunas = _repository.CarregarSaltosSequenciaisEmLacunas(
                                tempSequenciaSaltos, caixa, filial, serie, conexao);

                            // Log de performance
                            double duracao = (DateTime.Now - inicio).TotalSeconds;
                            // A search taking longer than 5 seconds of wall-clock time is logged,
                            // and the gaps are returned either way.
                            if (duracao > 5) // Mais de 5 segundos
                            {
                                Util.CriarLog(
                                    $"Busca de saltos demorada: {duracao:F2}s - Caixa={caixa}, Loja={filial}, Serie={serie}",
                                    "", "", false, false, false, false, TipoLog.WSlinear);
                            }

                            return lacunas;
                        }
                    }
                }
            }
            catch (Exception ex)
            {                
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                // A failure on one register yields an empty list for it. The month-level loop then
                // moves on to the next register.
                return new List<WSLacuna>();
            }
        }
    }
}
