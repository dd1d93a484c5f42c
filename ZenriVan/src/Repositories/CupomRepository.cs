/*
 * Reads sales coupons (Cupom) from MySQL tables that are split by store and month, and reads queue
 * tables that list pending or sent coupons. For each month it handles, it checks that the month is
 * not before DATA_MIN_ENVIO and that the monthly sale table exists. It then copies the needed
 * sale, cancellation, fiscal-document and transaction rows into session temporary tables on one
 * connection (CriadorTabelas). QueryBusca builds an aggregate table and a join over these copies,
 * and Preencher maps each row, loading items and payments too. All the temporary tables and the
 * final query must share the same connection, because MySQL temporary tables are visible only to
 * the session that created them.
 */
using ZenriVan.Enums;
using ZenriVan.Extensions;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Services;
using ZenriVan.DatabaseLoggers;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace ZenriVan.Repositories
{
    /// <summary>
    /// Needs an item repository and a payment repository from the constructor; Preencher uses both
    /// for every coupon it builds.
    /// </summary>
    public class CupomRepository : ICupomRepository
    {
        /// <summary>
        /// Cutoff: month iterations whose date falls before it are skipped, and start dates before
        /// it are dropped in LoteCuponsNaoEnviados.
        /// </summary>
        private readonly static DateTime DATA_MIN_ENVIO = new DateTime(2024, 1, 1);
        private readonly IItemCupomRepository _itemRepository;
        private readonly IPagamentoRepository _pagamentoRepository;

        /// <summary>
        /// Resolves the monthly sale and fiscal-document table names from a store number and a
        /// date.
        /// </summary>
        private NomesTabelaService _tabelaService = new NomesTabelaService();

        public CupomRepository(IItemCupomRepository itemRepository, IPagamentoRepository pagamentoRepository)
        {
            _itemRepository = itemRepository;
            _pagamentoRepository = pagamentoRepository;
        }

        /// <summary>
        /// Maps the current row of a QueryBusca result, read through its column aliases, into a
        /// Cupom, then loads its items and payments. Each row therefore leads to two more
        /// repository loads. Casts such as (decimal) and int.Parse throw if the column is DBNull or
        /// not in the expected form.
        /// </summary>
        Cupom Preencher(IDataReader reader)
        {
            var doc = new Cupom
            {
                Loja = Convert.ToInt32(reader["loja"]),
                Rv = reader["cupom"].ToString(),
                IdTransacao = reader["transacao_id"].ToString(),
                Cpf = reader["cpf"].ToString(),
                CodigoOperador = reader["operator_id"].ToString(),
                Caixa = int.Parse(reader["pdv_code"].ToString()),
                Total = (decimal)reader["total"],
                TotalComDesconto = (decimal)reader["total_com_desconto"],
                NumNf = reader["num_cfe"] as int?,
                SerieNf = reader["serie"] as int?,
                TipoDocumento = reader["cod_mod"].ToString() == "59" ? TipoDocumento.SAT : TipoDocumento.NFCE,
                ChaveNf = reader["chv_cfe"].ToString(),
                NumSat = reader["nr_sat"].ToString(),
                DataHora = Convert.ToDateTime(((DateTime)reader["date"]).ToString("yyyy-MM-dd") + " " + reader["time"]?.ToString())
            };

            // Items and payments are keyed by store, coupon number, register and calendar day
            // only, not by the time.
            doc.Itens = _itemRepository.CarregarLista(doc.Loja, doc.Rv, doc.Caixa, doc.DataHora.Date);
            doc.Pagamentos = _pagamentoRepository.CarregarLista(doc.Loja, doc.Rv, doc.Caixa, doc.DataHora.Date);

            return doc;
        }

        /// <summary>
        /// Lists queue rows for a store whose data falls between the two dates. Only the date parts
        /// are used, and both ends are inclusive. The optional filters are added only when they are
        /// given. Because this is an iterator, the connection opens on the first MoveNext and stays
        /// open until enumeration ends or the enumerator is disposed.
        /// </summary>
        public IEnumerable<CupomPendente> CarregarFilaPendentes(int loja, string filaPendentes, DateTime dataInicio, DateTime dataFim, int? caixa = null, (int, int)? intervaloCupom = null, int? limit = null)
        {
            var sql = @"select id, data, caixa, cupom, loja, json_envio, json_resposta, imediato from " + filaPendentes + $@" 
                        where loja = {loja} and data between '{dataInicio:yyyy-MM-dd}' and '{dataFim:yyyy-MM-dd}' ";

            // Here a caixa of 0 still filters for register 0, unlike CarregarLote, where 0 means
            // every register.
            if (caixa != null)
                sql += $" and caixa = {caixa} ";

            if (intervaloCupom != null)
                sql += $" and (cupom between {intervaloCupom?.Item1} and {intervaloCupom?.Item2}) ";

            // A limit of 0 is treated like null, so every matching row is returned.
            if (limit != null && limit != 0)
                sql += " LIMIT " + limit;

            using (var cn = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, cn))
            {
                while (reader.Read())
                {
                    yield return CupomPendente.Preencher(reader);
                }
            }
        }

        /// <summary>
        /// Counts a store's queue rows whose json_resposta holds any non-empty text.
        /// </summary>
        public long QuantidadeFilaPendentesComErro(int loja, string filaPendentes)
        {
            var sql = @"select count(*) from " + filaPendentes + $@"
                        where loja = {loja} and json_resposta != '' and json_resposta is not null";

            using (var cn = DBHelper.ConexaoBD())
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = sql;
                // MySQL returns COUNT(*) as a 64-bit integer, so the scalar is unboxed as long.
                return (long)cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Counts every queue row for the store, whatever its response state.
        /// </summary>
        public long QuantidadeFilaPendentes(int loja, string filaPendentes)
        {
            var sql = @"select count(*) from " + filaPendentes + $@"
                        where loja = {loja}";

            using (var cn = DBHelper.ConexaoBD())
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = sql;
                return (long)cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// Uses the same response filter as QuantidadeFilaPendentesComErro but maps rows inline.
        /// Loja comes from the parameter rather than from the row. The unboxing casts need id to
        /// come back as Int32 and imediato as Int16; any other runtime type throws
        /// InvalidCastException.
        /// </summary>
        public IEnumerable<CupomPendente> CarregarFilaPendentesComErro(int loja, string filaPendentes)
        {
            var sql = @"select id, data, caixa, cupom, loja, json_envio, json_resposta, imediato from " + filaPendentes + $@"
                        where loja = {loja} and json_resposta != '' and json_resposta is not null";

            using (var cn = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, cn))
            {
                while (reader.Read())
                {
                    yield return new CupomPendente()
                    {
                        Id = (int)reader["id"],
                        Caixa = int.Parse(reader["caixa"].ToString()),
                        DataHora = (DateTime)reader["data"],
                        Loja = loja,
                        Rv = reader["cupom"].ToString(),
                        JsonEnvio = reader["json_envio"].ToString(),
                        JsonResposta = reader["json_resposta"].ToString(),
                        Imediato = (short)reader["imediato"],
                    };
                }
            }
        }

        /// <summary>
        /// Collects every coupon in the date-time range into a list and returns it only after all
        /// months are processed. Each coupon is also passed to the optional callback as soon as it
        /// is read. Each month's temporary copies are filtered by the whole requested range, not by
        /// that month, and are then joined with that month's sale table.
        /// </summary>
        public IEnumerable<Cupom> CarregarLote(TipoIntegracao integracao, int loja,
            DateTime dataHoraInicio, DateTime dataHoraFim, bool apenasAutorizados = false, int? caixa = null,
            (int, int)? intervaloCupom = null, Action<Cupom> actionCupomAsync = null)
        {
            var transacoesRepo = new TransacoesRepository(integracao);
            var result = new List<Cupom>();

            // mesAtual keeps the day and time of dataHoraInicio. The loop compares the two ends
            // through PrimeiraDataDoMes, so it runs once for each month from the start month to
            // the end month.
            var mesAtual = dataHoraInicio;
            using (var cn = DBHelper.ConexaoBD())
            {
                while (mesAtual.PrimeiraDataDoMes() <= dataHoraFim.PrimeiraDataDoMes())
                {
                    // This compares the full mesAtual value, including its day, against the
                    // cutoff, not the start of its month.
                    if (mesAtual < DATA_MIN_ENVIO)
                    {
                        mesAtual = mesAtual.AddMonths(1);
                        continue;
                    }

                    // The four temporary-table wrappers last for one month's iteration. The
                    // creator methods drop any existing table before recreating it.
                    using (var tabTemporariaCupons = new TabelaTemporaria("logvenda", cn))
                    using (var tabTemporariaTransacoes = new TabelaTemporaria("logintegracao", cn))
                    using (var tabTemporariaCancelamentos = new TabelaTemporaria("logcancel", cn))
                    using (var tabTemporariaCfeSat = new TabelaTemporaria("logcfe", cn))
                    {
                        var nomeVendaTemp = _tabelaService.TabelaLogVenda(loja, mesAtual);
                        var nomeCfeTemp = _tabelaService.TabelaLogCfe(loja, mesAtual);
                        var nomeTransacoesTemp = transacoesRepo.TabelaLogTransacao(loja, mesAtual);

                        // A month with no sale table is skipped with no message, and no temporary
                        // tables are filled for it.
                        if (DBHelper.TabelaExistente(nomeVendaTemp, cn))
                        {
                            // All four copies must exist before QueryBusca runs. QueryBusca
                            // inspects the sale copy's columns and immediately inserts from the
                            // sale and cancellation copies.
                            CriadorTabelas.CriarLogTransacaoTemporaria(tabTemporariaTransacoes, nomeTransacoesTemp, dataHoraInicio, dataHoraFim, cn);
                            CriadorTabelas.CriarLogVendaTemporaria(tabTemporariaCupons, nomeVendaTemp, dataHoraInicio, dataHoraFim, cn);
                            CriadorTabelas.CriarLogCancelTemporaria(tabTemporariaCancelamentos, loja, dataHoraInicio, dataHoraFim, cn);
                            CriadorTabelas.CriarLogCfeTemporaria(tabTemporariaCfeSat, nomeCfeTemp, dataHoraInicio, dataHoraFim, cn);

                            var sql = QueryBusca(integracao, loja,
                                                      tabTemporariaCupons.Nome, tabTemporariaTransacoes.Nome,
                                                      tabTemporariaCancelamentos.Nome, tabTemporariaCfeSat.Nome, apenasAutorizados, cn);

                            // QueryBusca returns text that ends inside a WHERE clause, so each
                            // filter is added with " and". This filter applies the exact
                            // second-level range, while some copies were filtered by whole days.
                            sql += $" and CAST(CONCAT(v.data, ' ',v.hora) AS DATETIME) between '{dataHoraInicio:yyyy-MM-dd HH:mm:ss}' and '{dataHoraFim:yyyy-MM-dd HH:mm:ss}' ";

                            // A caixa of 0 is treated like null here, so every register is
                            // included.
                            if (caixa != null && caixa != 0)
                                sql += $" and v.caixa = {caixa} ";

                            if (intervaloCupom != null)
                                sql += $" and (v.cupom between {intervaloCupom?.Item1} and {intervaloCupom?.Item2}) ";

                            // Groups the rows duplicated by the transaction join back to one per
                            // key, and orders the coupons by their combined date and time.
                            sql += " GROUP BY m.id, m.cpf, v.operador, v.caixa,v.total, v.data, v.hora, v.loja, v.cupom order by CAST(CONCAT(v.data, ' ',v.hora) AS DATETIME)";

                            try
                            {
                                using (var reader = DBHelper.RecuperaReader(sql, cn, 99999))
                                {
                                    while (reader.Read())
                                    {
                                        var doc = Preencher(reader);
                                        result.Add(doc);

                                        // An exception in the callback is logged with its message
                                        // and stack trace and is not rethrown. The coupon stays in
                                        // the result and reading continues.
                                        try
                                        {
                                            actionCupomAsync?.Invoke(doc);
                                        }
                                        catch (Exception ex)
                                        {
                                            Util.CriarLog("Erro ao executar actionCupomAsync " + ex.Message + "\n" + ex.StackTrace);
                                        }
                                    }
                                }
                            }
                            catch (Exception)
                            {
                                throw;
                            }
                        }
                    }
                    mesAtual = mesAtual.AddMonths(1);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns the earliest and latest data in the whole queue table, with no store filter.
        /// dataFim is moved 23.9999 hours later: 0.9999 h is 3599.64 s, so a latest date D becomes
        /// D at 23:59:59.64. An empty table makes MIN and MAX null, which gives default(DateTime)
        /// and that same offset. CarregarProximosPendentes then runs its single month iteration
        /// below the cutoff and does nothing.
        /// </summary>
        public void RecuperaIntervaloPendentes(out DateTime dataInicio, out DateTime dataFim, string nomeFila)
        {
            var sql = "select min(data) as dtInicio, max(data) as dtFim from " + nomeFila + ";";
            using (var cn = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, cn))
            {
                if (reader.Read())
                {
                    dataInicio = (DateTime)(reader["dtInicio"] == DBNull.Value ? default(DateTime) : reader["dtInicio"]);
                    dataFim = (DateTime)(reader["dtFim"] == DBNull.Value ? default(DateTime) : reader["dtFim"]);
                    dataFim = dataFim.AddHours(23.9999);
                    return;
                }
                // Fallback for when the reader returns no row at all.
                dataInicio = default(DateTime);
                dataFim = default(DateTime);
            }
        }

        /// <summary>
        /// Passes the queue copy's name so that QueryBusca starts from the queue with an inner
        /// join. Only coupons listed there are returned, and the authorized-only filter stays off.
        /// </summary>
        private string QueryBuscaPendentes(TipoIntegracao integracao, int loja,
                        TabelaTemporaria logvenda, TabelaTemporaria logTransacao, TabelaTemporaria filaPendentes,
                        TabelaTemporaria logcancel, TabelaTemporaria logcfe,
                        IDbConnection cn)
        {
            return QueryBusca(integracao, loja, logvenda.Nome, logTransacao.Nome
                        , logcancel.Nome, logcfe.Nome, false, cn, filaPendentes.Nome);
        }

        /// <summary>
        /// Builds the query straight from the aggregate table, with no queue and with the
        /// authorized-only filter off.
        /// </summary>
        private string QueryBuscaNormal(
                TipoIntegracao integracao, int loja, TabelaTemporaria logvenda, TabelaTemporaria logTransacao,
                TabelaTemporaria logcancel, TabelaTemporaria logcfe, IDbConnection cn)
        {
            return QueryBusca(integracao, loja, logvenda.Nome, logTransacao.Nome
                                , logcancel.Nome, logcfe.Nome, false, cn);
        }

        /// <summary>
        /// Has a side effect before it returns the SQL. It creates a new temporary table on cn,
        /// named "target" plus a random number, and fills it with one aggregated row per coupon.
        /// The returned SELECT reads from that table, so it must run on the same connection. The
        /// text ends with an open WHERE clause for callers to extend.
        /// </summary>
        private string QueryBusca(TipoIntegracao integracao, int loja, string logvenda, string logTransacao, string logcancel, string logcfe, bool apenasAutorizados, IDbConnection cn, string filaPendentes = null)
        {
            // Looks for the optional cupom_processado column on the given sale table. With
            // CriadorTabelas, that table is the temporary copy, which carries the column only if
            // its source has it.
            bool possuiCupomProcessado = DBHelper.ExisteCampoTabela_Leve(logvenda, "cupom_processado", cn);

            var queryTemporaria = "(SELECT SUM(prunit) AS prunit, SUM(v.quant) AS quant, SUM(total) AS total, SUM(desconto) AS desconto, v.operador, v.caixa, v.loja, v.DATA, hora, v.cupom ";

            if (possuiCupomProcessado)
            {
                queryTemporaria += " ,max(v.cupom_processado) as cupom_processado  ";
            }
            // Joins only cancellations of type 6. The CASE keeps rows of tipo 1, and rows of tipo
            // 2 that have reproccanc = 1. For example, tipo 2 with reproccanc 0 yields 1 and is
            // excluded. A coupon with a matching cancellation is kept only if tipocancel is 0 or
            // 3.
            queryTemporaria += $" FROM {logvenda} v LEFT JOIN {logcancel} c ON v.data = c.data AND v.cupom = c.cupom AND v.caixa = c.caixa AND v.loja = c.empresa AND c.tipo = 6 " +
                $"where (CASE WHEN v.tipo = 2 AND v.reproccanc = 1 THEN 0 when v.tipo = 1 then 0 ELSE 1 END) = 0 AND (c.tipocancel IS NULL OR c.tipocancel IN(0,3)) ";

            if (possuiCupomProcessado)
            {
                // When the column exists, only coupons marked as processed are aggregated.
                queryTemporaria += " AND v.cupom_processado = 1 ";
            }

            // Narrows further to tipo 1, which drops reprocessed tipo 2 rows.
            if (apenasAutorizados)
                queryTemporaria += " and v.tipo = 1 ";

            // The grouping columns are the same as the target table's primary key, so each group
            // fills exactly one key.
            queryTemporaria += " GROUP BY cupom, DATA, caixa, loja)";

            // Random.Next has an exclusive upper bound, so the suffix is between 1000 and 99998.
            var name = "target" + new Random().Next(1000, 99999).ToString();
            using (var cmd = cn.CreateCommand())
            {
                // Amounts are stored as DECIMAL(10,2), and caixa, loja and cupom are stored as
                // text. Later joins therefore cast them back to numbers.
                cmd.CommandText = "CREATE TEMPORARY TABLE " + name + @" (
                                    prunit DECIMAL(10,2),
                                    quant DECIMAL(10,2),
                                    total DECIMAL(10,2),
                                    desconto DECIMAL(10,2),
                                    operador INT,
                                    caixa VARCHAR(3),
                                    loja VARCHAR(10),
                                    data DATE,
                                    hora TIME,
									
                                    cupom VARCHAR(20)";

                if (possuiCupomProcessado)
                {
                    cmd.CommandText += ", cupom_processado TINYINT";
                }

                cmd.CommandText += ", PRIMARY KEY (cupom, data, loja, caixa))";
                cmd.ExecuteNonQuery();
                // Raises the session's network timeouts before the long INSERT…SELECT. The command
                // timeout is raised to match on the next line.
                cmd.CommandText = "set net_write_timeout=99999; set net_read_timeout=99999";
                cmd.ExecuteNonQuery();
                cmd.CommandTimeout = 99999;
                cmd.CommandText = "insert into " + name + " " + queryTemporaria;
                cmd.ExecuteNonQuery();
            }

            // cpf is returned as empty text when it is null or empty, or when identificar is 0.
            // total_com_desconto is total minus desconto, so 50.00 with 5.00 off gives 45.00.
            var sql = @"SELECT m.id AS transacao_id, IF(m.cpf IS NULL or m.cpf = '' OR identificar = 0, '', m.cpf) AS cpf, v.operador AS operator_id, 
            v.caixa AS pdv_code, (v.total) AS total, (v.total - v.desconto) AS total_com_desconto, v.data AS 'date', v.hora AS 'time', v.loja AS loja, v.cupom 
            AS cupom, cfe.num_cfe, cfe.serie, cfe.cod_mod, cfe.chv_cfe, cfe.nr_sat ";

            // The queue's coupon is matched numerically, so '00123' and '123' join. The store is
            // fixed to the parameter instead of being taken from the queue row.
            if (filaPendentes != null)
                sql += @"FROM " + filaPendentes + @" p " +
                $@"INNER JOIN {name} v ON CAST(v.cupom AS UNSIGNED) = CAST(p.cupom AS UNSIGNED) AND v.data = p.data AND v.loja = {loja} and v.caixa = p.caixa";
            else
                sql += @"FROM " + name + " v ";

            // A LEFT JOIN keeps coupons that have no fiscal record; their fiscal columns are null.
            sql += @" LEFT JOIN " + logcfe + @" cfe ON v.caixa = cfe.caixa AND v.cupom = cfe.rv ";

            // Register and coupon are compared as unsigned numbers on the same day. Only
            // transactions that are not cancelled take part in the join.
            sql += $@"LEFT JOIN {logTransacao} m ON CAST(m.caixa AS UNSIGNED) = CAST(v.caixa AS UNSIGNED) AND CAST(m.rv AS UNSIGNED) = CAST(v.cupom AS UNSIGNED) AND m.`data` = v.data " +
                $@"AND m.loja = {loja} AND (m.tipo_cancelamento = 0 OR m.tipo_cancelamento IS NULL) ";

            // Keeps coupons that have no joined transaction (null status) or whose status is at or
            // above the confirmation value for the integration.
            sql += $"where (m.tipo_cancelamento = 0 or m.tipo_cancelamento IS NULL) and (m.status >= {StatusTransacaoComum.GetConfirmStatus(integracao)} or m.status is null) ";

            return sql;
        }

        /// <summary>
        /// Each method drops the wrapper's table and then recreates it as a session temporary copy
        /// of a source table, using the latin1 charset below. The rows are filtered by the
        /// requested range.
        /// </summary>
        private static class CriadorTabelas
        {
            //Defalt Charset/ Collate
            private const string CHARSET = "DEFAULT CHARSET = latin1 COLLATE = LATIN1_SWEDISH_CI";

            /// <summary>
            /// The coupon is cast to unsigned, so '00123' becomes 123 and matches the numeric casts
            /// in QueryBusca. This copy is filtered by exact date and time. The other copies are
            /// filtered by whole days.
            /// </summary>
            public static void CriarLogVendaTemporaria(TabelaTemporaria tabTemporaria, string logvenda,
                    DateTime dataInicio, DateTime dataFim, IDbConnection cn)
            {
                const string TEMPORARIA = "temporary";
                tabTemporaria.Drop();

                string sql = $"create {TEMPORARIA} table {tabTemporaria} {CHARSET} as " +
                    "select CAST(cupom as UNSIGNED) as cupom, loja, caixa, data, quant, tipo, reproccanc, total, desconto, operador, hora, prunit ";

                // This uses the column check that takes no connection. Its result decides whether
                // QueryBusca later finds cupom_processado on the copy.
                if (DBHelper.ExisteCampoTabela(logvenda, "cupom_processado"))
                {
                    sql += $", cupom_processado ";
                }

                sql += $" from {logvenda} v where CAST(CONCAT(v.data, ' ', v.hora) AS DATETIME) " +
                       $"between '{dataInicio:yyyy-MM-dd HH:mm:ss}' and '{dataFim:yyyy-MM-dd HH:mm:ss}'";

                DBHelper.ExecutaInstrucaoSQL(sql, cn);
            }

            /// <summary>
            /// Only the date parts are used, both inclusive. Transactions from the whole first and
            /// last days are copied.
            /// </summary>
            public static void CriarLogTransacaoTemporaria(TabelaTemporaria tabTemporaria, string logtransacao, DateTime dataInicio, DateTime dataFim, IDbConnection cn)
            {
                tabTemporaria.Drop();
                const string TEMPORARIA = "temporary";
                DBHelper.ExecutaInstrucaoSQL($"create {TEMPORARIA} table {tabTemporaria} {CHARSET} as " +
                                      $"select * from {logtransacao} a where data between '{dataInicio:yyyy-MM-dd}' and '{dataFim:yyyy-MM-dd}'", cn);
            }

            /// <summary>
            /// Copies the queue rows within the whole-day range. Its columns, including id and
            /// imediato, are used by CarregarProximosPendentes.
            /// </summary>
            public static void CriarFilaPendentesTemporaria(TabelaTemporaria tabTemporaria, string filaPendentes, DateTime dataInicio, DateTime dataFim, IDbConnection cn)
            {
                const string TEMPORARIA = "temporary";
                tabTemporaria.Drop();
                DBHelper.ExecutaInstrucaoSQL($"create {TEMPORARIA} table {tabTemporaria} {CHARSET} as " +
                                      $"select * from {filaPendentes} v where data between '{dataInicio:yyyy-MM-dd}' and '{dataFim:yyyy-MM-dd}'", cn);
            }

            /// <summary>
            /// Reads the single logcancel table, not a monthly table. Only cancellations of type 6
            /// for this store are kept.
            /// </summary>
            public static void CriarLogCancelTemporaria(TabelaTemporaria tabTemporaria, int loja, DateTime dataInicio, DateTime dataFim, IDbConnection cn)
            {
                const string TEMPORARIA = "temporary";
                tabTemporaria.Drop();
                DBHelper.ExecutaInstrucaoSQL($"create {TEMPORARIA} table {tabTemporaria} {CHARSET} as " +
                                     $"select * from logcancel where data between '{dataInicio:yyyy-MM-dd}' and '{dataFim:yyyy-MM-dd}' and tipo = 6 and empresa = {loja}", cn);
            }

            /// <summary>
            /// Keeps only fiscal rows whose rv is all digits and greater than zero, filtered by
            /// dt_doc. For example, 'A12' and '0' are dropped, and '0045' is stored as 45.
            /// </summary>
            internal static void CriarLogCfeTemporaria(TabelaTemporaria tabTemporaria, string logcfe, DateTime dataInicio, DateTime dataFim, IDbConnection cn)
            {
                const string TEMPORARIA = "temporary";
                tabTemporaria.Drop();
                DBHelper.ExecutaInstrucaoSQL(
                        $"create {TEMPORARIA} table {tabTemporaria} {CHARSET} as " +
                        "select CAST(rv as UNSIGNED) as rv, caixa, num_cfe, serie, cod_mod, chv_cfe, nr_sat from " + logcfe + " v " +
                        $" where dt_doc between '{dataInicio:yyyy-MM-dd}' and '{dataFim:yyyy-MM-dd}'" +
                        " and rv REGEXP '^[0-9]+$' " +
                        " and CAST(rv as UNSIGNED) > 0 " +
                        " and rv <> '' " +
                        " and rv IS NOT NULL ", cn
                );
            }
        }

        /// <summary>
        /// Streams the coupons listed in the pending queue. The date range comes from
        /// RecuperaIntervaloPendentes and is walked month by month. Each month's temporary copies
        /// use the whole queue range. Because this is an iterator, the connection, the temporary
        /// tables and the reader stay open while the caller handles each yielded coupon.
        /// </summary>
        public IEnumerable<Cupom> CarregarProximosPendentes(
            TipoIntegracao integracao, int loja,
            string filaPendentes, MelroNiaMonitorRealTimeLogger realTimeLogger, int[] ignoreIds = null)
        {
            var repo = new TransacoesRepository(integracao);
            RecuperaIntervaloPendentes(out DateTime dataInicio, out DateTime dataFim, filaPendentes);

            using (var cn = DBHelper.ConexaoBD())
            {
                // Starts at the first day of the earliest month, so the cutoff check compares
                // month starts.
                var mes = dataInicio.PrimeiraDataDoMes();
                while (mes <= dataFim.PrimeiraDataDoMes())
                {
                    if (mes < DATA_MIN_ENVIO)
                    {
                        mes = mes.AddMonths(1);
                        continue;
                    }

                    realTimeLogger?.LogMensagemRealTime($"[LOG INFORMATIVO] Processando lote pendentes mês {mes.ToString("MM/yy")}. Período: {dataInicio} até {dataFim}", true);

                    string nomeVendaTemp = _tabelaService.TabelaLogVenda(loja, mes);
                    string nomeCfeTemp = _tabelaService.TabelaLogCfe(loja, mes);

                    // A month with no sale table is skipped silently after the progress message.
                    if (DBHelper.TabelaExistente(nomeVendaTemp, cn))
                    {
                        string nomeTransacoesTemp = repo.TabelaLogTransacao(loja, mes);
                        using (var tabTemporariaCupons = new TabelaTemporaria("logvenda", cn))
                        using (var tabTemporariaTransacoes = new TabelaTemporaria("logintegracao", cn))
                        using (var tabTemporariaPendentes = new TabelaTemporaria("tempPendentes", cn))
                        using (var tabTemporariaCancelamentos = new TabelaTemporaria("logcancel", cn))
                        using (var tabTemporariaCfeSat = new TabelaTemporaria("logcfe", cn))
                        {
                            CriadorTabelas.CriarLogTransacaoTemporaria(tabTemporariaTransacoes, nomeTransacoesTemp, dataInicio, dataFim, cn);
                            CriadorTabelas.CriarLogVendaTemporaria(tabTemporariaCupons, nomeVendaTemp, dataInicio, dataFim, cn);
                            CriadorTabelas.CriarFilaPendentesTemporaria(tabTemporariaPendentes, filaPendentes, dataInicio, dataFim, cn);
                            CriadorTabelas.CriarLogCancelTemporaria(tabTemporariaCancelamentos, loja, dataInicio, dataFim, cn);
                            CriadorTabelas.CriarLogCfeTemporaria(tabTemporariaCfeSat, nomeCfeTemp, dataInicio, dataFim, cn);


                            // Running QueryBusca here creates and fills this month's aggregate
                            // table before the reader opens.
                            var queryBuscaPendentes = QueryBuscaPendentes(integracao, loja, tabTemporariaCupons, tabTemporariaTransacoes, tabTemporariaPendentes, tabTemporariaCancelamentos, tabTemporariaCfeSat, cn);

                            using (var tabTemporariaSubPendentes = new TabelaTemporaria("subTempPendentes", cn))
                            {
                                // MySQL cannot refer to the same temporary table twice in one
                                // query. A second copy is therefore made for the subquery. Ids
                                // listed in ignoreIds are excluded only when their imediato is not
                                // 1. With ignoreIds {5, 7}, row 7 is still returned if it has
                                // imediato 1.
                                if (ignoreIds != null && ignoreIds.Length > 0)
                                {
                                    DBHelper.ExecutaInstrucaoSQL($"create temporary table {tabTemporariaSubPendentes} as select * from {tabTemporariaPendentes} v", cn);
                                    queryBuscaPendentes += $" and p.id not in(SELECT id FROM {tabTemporariaSubPendentes} p WHERE id IN ({string.Join(",", ignoreIds.Select(x => x.ToString()))}) and imediato != 1)";
                                }

                                // Sorted ascending by p.imediato, then by coupon date and time.
                                queryBuscaPendentes += " ORDER BY p.imediato, date, time ";

                                using (var cmd = cn.CreateCommand())
                                {
                                    cmd.CommandText = "set net_write_timeout=99999; set net_read_timeout=99999";
                                    cmd.ExecuteNonQuery();
                                    cmd.CommandText = queryBuscaPendentes;
                                    cmd.CommandTimeout = 99999;
                                    using (var reader = cmd.ExecuteReader())
                                    {
                                        // IDataReader has no HasRows, hence the cast. An empty
                                        // month moves mes forward here and skips the advance at
                                        // the end of the loop, so it is not incremented twice.
                                        if (!((MySqlDataReader)reader).HasRows)
                                        {
                                            realTimeLogger?.LogMensagemRealTime("Busca encerrada, nenhum cupom pendente encontrado para o mês " + mes.ToString("MM/yy") + ".");
                                            mes = mes.AddMonths(1);
                                            continue;
                                        }

                                        int count = 0;
                                        realTimeLogger?.LogMensagemRealTime($"Encontrados cupons pendentes para o envio, realizando o envio dinâmico...");

                                        while (reader.Read())
                                        {
                                            count++;

                                            var doc = Preencher(reader);

                                            yield return doc;
                                        }
                                        // Written only once the caller has enumerated all of this
                                        // month's rows.
                                        realTimeLogger?.LogMensagemRealTime($"Envio de {count} cupons finalizado com sucesso!");
                                    }
                                }
                            }
                        }
                    }

                    mes = mes.AddMonths(1);
                }
            }
        }

        /// <summary>
        /// Carrega os cupons não enviados (quando a loja é um ouvinte) da fila de enviados de um mês em específico.
        /// </summary>
        private IEnumerable<Cupom> CarregarNaoEnviados(
            TipoIntegracao integracao, int loja,
            string fila, DateTime dataInicio,
            DateTime dataFim, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            // All table names come from dataInicio's month, so only that month's sale, fiscal and
            // transaction tables are read, even if dataFim falls in a later month.
            var repo = new TransacoesRepository(integracao);
            string nomeVendaTemp = _tabelaService.TabelaLogVenda(loja, dataInicio);
            string nomeCfeTemp = _tabelaService.TabelaLogCfe(loja, dataInicio);
            string nomeTransacoesTemp = repo.TabelaLogTransacao(loja, dataInicio);

            using (var cn = DBHelper.ConexaoBD())
            using (var tabTemporariaFila = new TabelaTemporaria(fila, cn))
            using (var tabTemporariaCupons = new TabelaTemporaria("logvenda", cn))
            using (var tabTemporariaTransacoes = new TabelaTemporaria("logintegracao", cn))
            using (var tabTemporariaCancelamentos = new TabelaTemporaria("logcancel", cn))
            using (var tabTemporariaCfeSat = new TabelaTemporaria("logcfe", cn))
            {
                if (DBHelper.TabelaExistente(nomeVendaTemp, cn))
                {
                    realTimeLogger?.LogMensagemRealTime($"Preparando dados para a busca de cupons não enviados.");
                    CriadorTabelas.CriarLogTransacaoTemporaria(tabTemporariaTransacoes, nomeTransacoesTemp, dataInicio, dataFim, cn);
                    CriadorTabelas.CriarLogVendaTemporaria(tabTemporariaCupons, nomeVendaTemp, dataInicio, dataFim, cn);
                    CriadorTabelas.CriarLogCancelTemporaria(tabTemporariaCancelamentos, loja, dataInicio, dataFim, cn);
                    CriadorTabelas.CriarLogCfeTemporaria(tabTemporariaCfeSat, nomeCfeTemp, dataInicio, dataFim, cn);

                    // Finds sale rows in the range that have no matching coupon in the sent queue
                    // for this store, by the same day, numeric coupon and register, and groups
                    // them to one row per coupon. It reads the real monthly sale table, not the
                    // temporary copy. The result then takes the place of the queue in
                    // QueryBuscaPendentes.
                    var sqlTemporaria = $@"create temporary table {tabTemporariaFila} as select v.cupom, CAST(v.loja AS UNSIGNED) as loja, v.caixa, v.data " 
                        + $" from {nomeVendaTemp} v left join {fila} e" + $@" 
                    on e.data = v.data and cast(v.cupom as unsigned) = cast(e.cupom as unsigned) and e.caixa = v.caixa and e.loja = {loja} " +
                    $"where e.cupom is null and CAST(CONCAT(v.data, ' ', v.hora) AS DATETIME) between '{dataInicio:yyyy-MM-dd HH:mm:ss}' and '{dataFim:yyyy-MM-dd HH:mm:ss}' GROUP BY v.cupom, v.caixa, v.data, v.loja";

                    DBHelper.ExecutaInstrucaoSQL("set net_write_timeout=99999; set net_read_timeout=99999", false, cn);

                    DBHelper.ExecutaInstrucaoSQL(sqlTemporaria, cn, false, 99999); 

                    realTimeLogger?.LogMensagemRealTime($"Buscando cupons não enviados...");

                    var sql = QueryBuscaPendentes(integracao, loja,
                                                  tabTemporariaCupons, tabTemporariaTransacoes,
                                                  tabTemporariaFila, tabTemporariaCancelamentos, tabTemporariaCfeSat,
                                                  cn);

                    using (var reader = DBHelper.RecuperaReader(sql, cn, 99999))
                    {
                        // When no row is found it logs and ends the iteration, which disposes the
                        // reader, the temporary wrappers and the connection.
                        if (!((MySqlDataReader)reader).HasRows)
                        {
                            realTimeLogger?.LogMensagemRealTime("Busca encerrada, nenhum cupom não enviado encontrado para envio.");
                            yield break;
                        }

                        int count = 0;
                        realTimeLogger?.LogMensagemRealTime($"Encontrados cupons não enviados para o envio, realizando o envio dinâmico...");

                        while (reader.Read())
                        {
                            count++;

                            var doc = Preencher(reader);

                            yield return doc;
                        }
                        realTimeLogger?.LogMensagemRealTime($"Envio de {count} cupons finalizado com sucesso!");
                    }
                }
            }
        }

        /// <summary>
        /// Carrega mês a mês os cupons não enviados (quando a loja é um ouvinte).
        /// </summary>
        public IEnumerable<Cupom> LoteCuponsNaoEnviados(
            int filial, TipoIntegracao tipoIntegracao,
            DateTime dataUltimaExportacaoNormal,
            MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            // Covers the 25 days before the last normal export, up to one second before it. The
            // range is split where a month boundary falls.
            var datasDeInicioSeparadasPorMes = new List<DateTime>();

            // For an export on the 10th, going back 25 days lands in the previous month, so two
            // batches are made. For an export on the 28th, the start is the 3rd of the same month,
            // so there is one batch.
            var dataInicio = dataUltimaExportacaoNormal.AddDays(-25);

            datasDeInicioSeparadasPorMes.Add(dataInicio);

            // The second batch starts at PrimeiroDiaDoMes of the export date. The first batch
            // still ends at the export time, but CarregarNaoEnviados reads only its start month's
            // tables.
            if (dataUltimaExportacaoNormal.Month != dataInicio.Month)
                datasDeInicioSeparadasPorMes.Add(dataUltimaExportacaoNormal.PrimeiroDiaDoMes());

            // Start dates before the cutoff are dropped, so there can be zero, one or two batches.
            datasDeInicioSeparadasPorMes = datasDeInicioSeparadasPorMes.Where(x => x >= DATA_MIN_ENVIO).ToList();

            int count = 1;
            foreach (var data in datasDeInicioSeparadasPorMes)
            {
                realTimeLogger?.LogMensagemRealTime($"[LOG INFORMATIVO] Processando lote {count}/{datasDeInicioSeparadasPorMes.Count}. Período: {data} até {(dataUltimaExportacaoNormal.AddSeconds(-1))}", true);

                // The sent-queue table is resolved separately for each batch start date. A blank
                // name skips that batch without advancing the progress counter.
                var repoFilaTemp = new FilaDinamicaRepository<BaseCupom>(data);
                var nomeTabelaFila = repoFilaTemp.RecuperaFila(TipoFila.enviados, tipoIntegracao, "cupons");
                if (string.IsNullOrWhiteSpace(nomeTabelaFila))
                    continue;

                foreach (var doc in CarregarNaoEnviados(tipoIntegracao, filial, nomeTabelaFila, data, dataUltimaExportacaoNormal.AddSeconds(-1), realTimeLogger))
                    yield return doc;

                count++;
            }
        }

        /// <summary>
        /// Convert.ToInt16 turns true into 1 and false into 0 for the imediato flag of one queue
        /// row.
        /// </summary>
        public void PriorizarItemFila(int id, bool valor, string filaPendentes)
        {
            DBHelper.ExecutaInstrucaoSQL($"update {filaPendentes} set imediato = {Convert.ToInt16(valor)} where id = {id}");
        }

        public void PriorizarItensFila(List<int> id, bool valor, string filaPendentes)
        {
            // Sets the same imediato value on every listed id in one statement; the ids are joined
            // with commas.
            DBHelper.ExecutaInstrucaoSQL($"update {filaPendentes} set imediato = {Convert.ToInt16(valor)} where id in( {string.Join(",", id)})");
        }

    }
}
