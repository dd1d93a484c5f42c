/*
 * Finds groups of Scanntech sale log rows that still need sending, builds per-group temporary
 * copies of the matching sales, payment, cancellation, TEF and Scanntech log rows, and reports or
 * resets transmission state. A caller takes groups from PendentesTransmissao, then passes each one
 * to PreparaTransmissao, which swaps the source table names held in that ScanntechVendaLog for the
 * names of new temporary tables. ExcluirTabelaTempScanntech drops those copies, and it also runs
 * when preparation fails. Shared state lives in the venda_transmitida and fechamento_* columns of
 * scanntech_venda_logs, which the counting queries treat as 0 pending, 1 transmitted and 2 error.
 * FechamentosComPendencias, GridAcompanhamento and the two totals read that state, and
 * RetransmitirFechamentos resets it and reschedules a monitor_processamentos row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MideZo.Model.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using static LinearMonitorCommons.DB.DBHelper;

namespace MideZo.Model.Scanntech
{
    public class ScanntechVendaLog
    {       
        /// <summary>
        /// PendentesTransmissao fills these with source table names. PreparaTransmissao then
        /// overwrites each one with the name of the temporary copy it builds, and
        /// ExcluirTabelaTempScanntech later matches those names by prefix.
        /// </summary>
        public string TabelaVenda { get; set; }
        public string TabelaFinalizacao { get; set; }
        public string TabelaCancelamento { get; set; }
        /// <summary>
        /// Empty after PendentesTransmissao; only PreparaTransmissao sets it, to the temporary
        /// Scanntech log copy.
        /// </summary>
        public string TabelaLogScanntech { get; set; }
        public string TabelaLogTef { get; set; }
        /// <summary>
        /// Parsed from the text loja column. PreparaTransmissao formats it back with three digits
        /// when matching loja, so 7 becomes 007.
        /// </summary>
        public int EmpresaCodigo { get; set; }
        public string Caixa { get; set; }
        public DateTime Data { get; set; }
        /// <summary>
        /// Sale counters for venda_transmitida values 1, 0 and 2, filled by
        /// FechamentosComPendencias and GridAcompanhamento; PendentesTransmissao leaves them at
        /// zero.
        /// </summary>
        public long QtdeVendasTransmitidas { get; set; }
        public long QtdeVendasPendentes { get; set; }
        public long QtdeVendasErros { get; set; }

        /// <summary>
        /// Earliest data in the group; together with Termino it bounds every copy made by the
        /// Montar* methods.
        /// </summary>
        public DateTime Inicio { get; set; }

        public DateTime Termino { get; set; }

        /// <summary>
        /// Closing counters, filled only by GridAcompanhamento.
        /// </summary>
        public long QtdeFechTransmitidas { get; set; }
        public long QtdeFechPendentes { get; set; }
        public long QtdeFechErros { get; set; }
        /// <summary>
        /// Lowest and highest cupom of the group, kept as text. For MOVIMENTO_VENDAS the Montar*
        /// methods paste them unquoted into a between clause.
        /// </summary>
        public string CupomMin { get; set; }
        public string CupomMax { get; set; }

        /// <summary>
        /// Reads pending groups from scanntech_venda_logs joined to scanntech_locais with one
        /// query, whose WHERE and GROUP BY depend on tipoTransmissao. Each accepted row becomes a
        /// ScanntechVendaLog holding source table names, a date span and a cupom span, and
        /// ValidaDuplicidades clears the group's duplicates before it is added. Any failure is
        /// rethrown after ExcluirTabelaTempScanntech runs on the last log built.
        /// </summary>
        public List<ScanntechVendaLog> PendentesTransmissao(int tipoTransmissao)
        {
            List<ScanntechVendaLog> results = new List<ScanntechVendaLog>();
            // Initialised so the catch block always has an object to pass to
            // ExcluirTabelaTempScanntech, even when the query fails before any row is read.
            ScanntechVendaLog log = new ScanntechVendaLog();
            string filtroWhere = "";
            string filtroGroupBy = "";
            try
            {

                // Table names are built per row in SQL. The sales table uses month then two-digit
                // year, while the payment and TEF tables use year then month, so loja 001 gives
                // log001venda followed by MMYY but log001fin followed by YYMM. The inner join
                // drops logs of any loja that has no scanntech_locais row.
                filtroWhere = "select v.loja, concat('log', v.loja, 'venda', date_format(v.data,'%m%y')) as tabela_venda, " +
                    "concat('log', v.loja, 'fin', date_format(v.data,'%y%m')) as tabela_finalizacao, " +
                    "concat('logtef', date_format(v.data,'%y%m')) as tabela_tef, " +
                    "v.caixa, v.data, min(v.data) as inicio, max(v.data) as termino, " +
                    "min(v.venda_transmitida) as min_venda_transmitida, max(v.venda_transmitida) as max_venda_transmitida, " +
                    "count(v.cupom) as quantos, " +
                    "min(v.cupom) cupom_min, max(v.cupom) cupom_max from scanntech_venda_logs v " +
                    "inner join scanntech_locais l on l.emp_codigo = cast(v.loja as signed integer) where ";

                // Each case appends its own filter. A value outside the three constants adds no
                // filter here.
                switch (tipoTransmissao)
                {
                    // Sales: rows with venda_transmitida 0 that pass the msg_erro_venda test, one
                    // group per loja, caixa and data. Groups are ordered by date with the largest
                    // first and capped at 300 per call.
                    case ScanntechTipoLogsPendentes.MOVIMENTO_VENDAS:
                        filtroWhere += "v.venda_transmitida = 0 and (v.msg_erro_venda is null = '' or v.msg_erro_venda is null) ";                        
                        filtroGroupBy = ", v.caixa, v.data order by v.data, quantos desc, v.caixa, v.loja limit 300";
                        break;
                    // Daily closing: rows whose fechamento_diario_transmitido is still 0 and whose
                    // data is before the value from Helper.FormataData(0), grouped per loja, data
                    // and caixa, capped at 1000 groups.
                    case ScanntechTipoLogsPendentes.FECHAMENTO_DIARIO:
                        filtroWhere += "v.fechamento_diario_transmitido = 0 and v.data < '" + Helper.FormataData(0) + "' ";                        
                        filtroGroupBy = ", v.data, v.caixa order by v.data, v.loja, v.caixa limit 1000";
                        break;
                    // Promotion closing uses the same date bound on
                    // fechamento_promocao_transmitido, but sets no extra grouping and no limit.
                    // Each loja therefore comes back as one row, whose Inicio and Termino span all
                    // its matching dates.
                    case ScanntechTipoLogsPendentes.FECHAMENTO_PROMOCAO:
                        filtroWhere += "v.fechamento_promocao_transmitido = 0 and v.data < '" + Helper.FormataData(0) + "' ";                        
                        break;
                }

                // FiltroGeral lands between the case filter and the group by, so whatever it holds
                // continues this WHERE clause.
                filtroWhere += Constants.FiltroGeral;

                // The group by always starts with v.loja; filtroGroupBy adds further columns plus
                // order and limit.
                filtroWhere += " group by v.loja " + filtroGroupBy;

                // Each query opens its own velrivel connection. The using blocks dispose the
                // connection and reader even when a row fails to convert.
                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {

                            // For closings, a group is taken only when every one of its sales is
                            // transmitted, that is when min and max of venda_transmitida are both
                            // 1. A group with states 1, 1 and 0 has min 0 and is skipped for both
                            // closing types. The literal 1 here equals MOVIMENTO_VENDAS, so every
                            // sales group passes.
                            if ((dr.GetInt16(dr.GetOrdinal("min_venda_transmitida")) == 1 &&
                                dr.GetInt16(dr.GetOrdinal("max_venda_transmitida")) == 1) || tipoTransmissao == 1)
                            {

                                // TabelaCancelamento starts as the shared logcancel name and
                                // TabelaLogScanntech as empty. Neither begins with a scann_
                                // prefix, so ExcluirTabelaTempScanntech ignores both until
                                // PreparaTransmissao replaces them.
                                log = new ScanntechVendaLog()
                                {
                                    TabelaVenda = dr.GetString(dr.GetOrdinal("tabela_venda")),
                                    TabelaFinalizacao = dr.GetString(dr.GetOrdinal("tabela_finalizacao")),
                                    TabelaCancelamento = "logcancel",
                                    TabelaLogTef = dr.GetString(dr.GetOrdinal("tabela_tef")),
                                    TabelaLogScanntech = "",
                                    EmpresaCodigo = Convert.ToInt32(dr.GetString(dr.GetOrdinal("loja"))),
                                    Data = dr.GetDateTime(dr.GetOrdinal("data")),
                                    Caixa = dr.GetString(dr.GetOrdinal("caixa")),
                                    Inicio = dr.GetDateTime(dr.GetOrdinal("inicio")),
                                    Termino = dr.GetDateTime(dr.GetOrdinal("termino")),
                                    CupomMin = dr.GetString(dr.GetOrdinal("cupom_min")),
                                    CupomMax = dr.GetString(dr.GetOrdinal("cupom_max")),
                                };

                                // Runs before the group is added. It deletes duplicate cupom rows
                                // in scanntech_venda_logs for this loja on the group's first date,
                                // using its own connection while this reader stays open.
                                ValidaDuplicidades(log.Inicio, dr.GetString(dr.GetOrdinal("loja")));

                                // All three cases add the log. Any other tipoTransmissao adds
                                // nothing, so the list comes back empty.
                                switch (tipoTransmissao)
                                {
                                    case ScanntechTipoLogsPendentes.MOVIMENTO_VENDAS:
                                        results.Add(log);
                                        break;
                                    case ScanntechTipoLogsPendentes.FECHAMENTO_DIARIO:
                                        results.Add(log);
                                        break;
                                    case ScanntechTipoLogsPendentes.FECHAMENTO_PROMOCAO:
                                        results.Add(log);
                                        break;
                                }
                            }
                        }
                    }
                }
                return results;
            }
            catch(Exception erro)
            {
                // Here log holds only permanent names starting with log, the name logcancel, or
                // empty strings, so the prefix checks keep all of them from being dropped.
                ExcluirTabelaTempScanntech(log);
                throw erro;
            }
        }

        /// <summary>
        /// Builds the temporary tables for one group returned by PendentesTransmissao and writes
        /// their names back into log in place of the source names. tipoTransmissao goes to each
        /// Montar* method, which uses it in the temporary name and to decide whether the cupom
        /// range and state filters apply. On failure, the copies already named in log are dropped
        /// and the exception is rethrown.
        /// </summary>
        public void PreparaTransmissao(int tipoTransmissao, ScanntechVendaLog log)
        {
            try
            {
                // Product codes are repaired in the source sales table before copying, so the copy
                // carries the corrected codprod values.
                ValidaCodProdZerado(log.TabelaVenda);
                log.TabelaVenda = MontarLogVenda(log.TabelaVenda, log.Inicio, log.Termino, tipoTransmissao, log.Caixa, 
                            log.CupomMin, log.CupomMax);

                // Must follow MontarLogVenda, because log.TabelaVenda now names the temporary
                // copy; cancellation flags are thus judged only against the sales copied for this
                // caixa and span. It must also precede MontarVendaScanntech, since it updates
                // scanntech_venda_logs rows that the later call copies.
                AtualizarCancelamentos(log.TabelaVenda, log.Inicio, log.EmpresaCodigo.ToString("000"), log.Caixa);

                // The current TabelaCancelamento value is not used as input; cancellations are
                // always copied from logcancel, filtered by EmpresaCodigo.
                log.TabelaCancelamento = MontarLogCancel(log.EmpresaCodigo, log.Inicio, log.Termino, tipoTransmissao, log.Caixa, 
                            log.CupomMin, log.CupomMax);
                log.TabelaFinalizacao = MontarLogFin(log.TabelaFinalizacao, log.Inicio, log.Termino, tipoTransmissao, log.Caixa, 
                            log.CupomMin, log.CupomMax);
                log.TabelaLogScanntech = MontarVendaScanntech(log.EmpresaCodigo, log.Inicio, log.Termino, tipoTransmissao, 
                            log.Caixa, log.CupomMin, log.CupomMax);

                log.TabelaLogTef = MontarLogTef(log.TabelaLogTef, log.Inicio, log.Termino, tipoTransmissao, 
                            log.Caixa, log.CupomMin, log.CupomMax);
            }
            catch (Exception e)
            {
                // A builder that fails drops its own table, and the field it would have set still
                // holds a source name. Only the completed copies are dropped here.
                ExcluirTabelaTempScanntech(log);
                throw e;
            }
        }

        /// <summary>
        /// Lists loja, caixa and data groups that still have pending or failed sales, or a daily
        /// closing not marked 1. FECHAMENTO_DIARIO and FECHAMENTO_PROMOCAO read only rows whose
        /// closing flag is 2. Any other value, including the default 0, reads rows newer than
        /// LimiteDiasEnvio days from ScanntechConfig and does not append FiltroGeral. Only the sale
        /// counters are copied into the returned objects.
        /// </summary>
        public static List<ScanntechVendaLog> FechamentosComPendencias(int tipoTransmissao = 0)
        {
            List<ScanntechVendaLog> results = new List<ScanntechVendaLog>();
            try
            {
                string filtroWhere = "select loja, concat('log',loja,'venda',date_format(data,'%m%y')) as tabela_venda, " +
                "concat('log',loja,'fin',date_format(data,'%y%m')) as tabela_finalizacao, caixa, data, " +
                    "sum(if(venda_transmitida = 0,1,0)) as qtde_vendas_pendentes, " +
                    "sum(if(venda_transmitida = 1,1,0)) as qtde_vendas_transmitidas, " +
                    "sum(if(venda_transmitida = 2,1,0)) as qtde_vendas_erros, " +
                    "sum(IF(fechamento_diario_transmitido = 1,0,1)) AS qtde_fechamentos_pendentes " +
                    "from scanntech_venda_logs where ";

                switch (tipoTransmissao)
                {
                    case ScanntechTipoLogsPendentes.FECHAMENTO_DIARIO:
                        filtroWhere += "fechamento_diario_transmitido = 2 ";
                        filtroWhere += Constants.FiltroGeral;
                        break;
                    case ScanntechTipoLogsPendentes.FECHAMENTO_PROMOCAO:
                        filtroWhere += "fechamento_promocao_transmitido = 2 ";
                        filtroWhere += Constants.FiltroGeral;

                        break;
                    default:
                        // now() minus the interval keeps the time of day, so the window starts at
                        // the current clock time LimiteDiasEnvio days back, not at midnight.
                        filtroWhere += "data > (now() - interval " + new ScanntechConfig(0).LimiteDiasEnvio.ToString() + " day) ";
                        break;

                }

                // qtde_fechamentos_pendentes counts every row whose daily flag is not 1, so both 0
                // and 2 count. A group is kept when any of the three counts is above zero.
                filtroWhere +=  "group by data, loja, caixa having qtde_vendas_pendentes > 0 or qtde_vendas_erros > 0 " +
                    "or qtde_fechamentos_pendentes > 0";

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            // Each group becomes one log with its source table names and sale
                            // counts; the QtdeFech* fields stay zero.
                            var log = new ScanntechVendaLog()
                            {
                                TabelaVenda = dr.GetString(dr.GetOrdinal("tabela_venda")),
                                TabelaFinalizacao = dr.GetString(dr.GetOrdinal("tabela_finalizacao")),
                                EmpresaCodigo = Convert.ToInt32(dr.GetString(dr.GetOrdinal("loja"))),
                                Data = dr.GetDateTime(dr.GetOrdinal("data")),
                                Caixa = dr.GetString(dr.GetOrdinal("caixa")),
                                QtdeVendasPendentes = dr.GetInt64(dr.GetOrdinal("qtde_vendas_pendentes")),
                                QtdeVendasTransmitidas = dr.GetInt64(dr.GetOrdinal("qtde_vendas_transmitidas")),
                                QtdeVendasErros = dr.GetInt64(dr.GetOrdinal("qtde_vendas_erros")),
                            };

                            results.Add(log);
                        }
                    }
                }

            }
            catch (Exception e)
            {
                throw e;
            }
            return results;
        }

        /// <summary>
        /// Returns one row per data, loja and caixa for the monitoring grid, newest date first. It
        /// covers dates from midnight LimiteDiasEnvio days ago onward, because date() cuts the time
        /// off. Table names are left empty, so these objects carry counts only.
        /// </summary>
        public static List<ScanntechVendaLog> GridAcompanhamento(int tipoTransmissao = 0)
        {
            List<ScanntechVendaLog> results = new List<ScanntechVendaLog>();
            try
            {
                // fechamentos_pendentes counts every row not marked 1, so error rows appear in
                // both pendentes and erro. A group with closing flags 0, 1 and 2 gives pendentes
                // 2, transmitidos 1 and erro 1. Every sum is at least zero, so the having clause
                // keeps every group.
                string filtroWhere = string.Format(@"select loja, caixa, data, 
                sum(if(venda_transmitida = 0,1,0)) as vendas_pendentes, 
                sum(if(venda_transmitida = 1,1,0)) as vendas_transmitidas, 
                sum(if(venda_transmitida = 2,1,0)) as vendas_erros, 
                sum(if(fechamento_diario_transmitido = 1,0,1)) AS fechamentos_pendentes, 
                sum(if(fechamento_diario_transmitido = 1,1,0)) AS fechamentos_transmitidos, 
                sum(if(fechamento_diario_transmitido = 2,1,0)) AS fechamentos_erro 
                from scanntech_venda_logs where data >= date((now() - interval {0} day)) 
                group by data, loja, caixa having vendas_pendentes >= 0 or vendas_transmitidas >= 0 or vendas_erros >= 0 
                or fechamentos_pendentes >= 0 or fechamentos_transmitidos >= 0 or fechamentos_erro >= 0 
                order by data desc, caixa desc",new ScanntechConfig(0).LimiteDiasEnvio);

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            var log = new ScanntechVendaLog()
                            {
                                TabelaVenda = "",
                                TabelaFinalizacao = "",
                                EmpresaCodigo = Convert.ToInt32(dr.GetString(dr.GetOrdinal("loja"))),
                                Data = dr.GetDateTime(dr.GetOrdinal("data")),
                                Caixa = dr.GetString(dr.GetOrdinal("caixa")),
                                QtdeVendasPendentes = dr.GetInt64(dr.GetOrdinal("vendas_pendentes")),
                                QtdeVendasTransmitidas = dr.GetInt64(dr.GetOrdinal("vendas_transmitidas")),
                                QtdeVendasErros = dr.GetInt64(dr.GetOrdinal("vendas_erros")),
                                QtdeFechPendentes = dr.GetInt64(dr.GetOrdinal("fechamentos_pendentes")),
                                QtdeFechTransmitidas = dr.GetInt64(dr.GetOrdinal("fechamentos_transmitidos")),
                                QtdeFechErros = dr.GetInt64(dr.GetOrdinal("fechamentos_erro")),
                            };

                            results.Add(log);
                        }
                    }
                }

            }
            catch (Exception e)
            {
                throw e;
            }
            return results;
        }

        /// <summary>
        /// Sets both closing flags back to 0 so the closings of the given dates, lojas and caixa
        /// are sent again. Only rows whose promotion closing is already 1 are reset. It then
        /// updates the monitor_processamentos row with id_processamento 22, and when envioImediato
        /// is false it moves that row's next run to the current date and time.
        /// </summary>
        public static void RetransmitirFechamentos(DateTime dataInicial, DateTime dataFinal,
            List<string> filiais, string caixa, bool envioImediato)
        {
            try
            {
                string filtroWhere = "update scanntech_venda_logs set fechamento_promocao_transmitido = 0, fechamento_diario_transmitido = 0";
                filtroWhere += " where fechamento_promocao_transmitido = 1 ";
                // Each filial goes through LiteralFilial, so numeric codes stay bare and the rest
                // become quoted literals, joined by commas inside in(...).
                filtroWhere += string.Format(" and data between '{0}' and '{1}' and loja in({2})", Helper.FormataData(dataInicial,0), 
                      Helper.FormataData(dataFinal, 0), string.Join(", ", filiais.Select(LiteralFilial).ToArray()));

                // An empty caixa leaves out the caixa filter. A null caixa passes this test and
                // becomes caixa = '' through the null coalescing.
                if (caixa != "")
                {
                    filtroWhere += string.Format(" and caixa = '{0}'", (caixa ?? "").Replace("\\", "\\\\").Replace("'", "''"));
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                // Setting id_processamento to itself keeps the statement valid when no other
                // column is added. With envioImediato true, the row is matched but left unchanged.
                filtroWhere = "update monitor_processamentos set id_processamento = id_processamento";

                if (!envioImediato)
                {
                    filtroWhere += ", hora_prevista_execucao = current_time, data_proxima_execucao = current_date";
                }

                filtroWhere += " where id_processamento = 22";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Turns a filial into an SQL literal. If it is all digits after trimming, it is returned
        /// bare, so ' 12 ' gives 12. Otherwise one pair of surrounding single quotes is removed,
        /// then backslashes and inner quotes are doubled before requoting: O'B gives 'O''B'. Null
        /// or blank gives ''.
        /// </summary>
        private static string LiteralFilial(string filial)
        {
            string valor = (filial ?? "").Trim();
            if (valor.Length > 0 && valor.All(c => c >= '0' && c <= '9'))
            {
                return valor;
            }
            if (valor.Length >= 2 && valor.StartsWith("'") && valor.EndsWith("'"))
            {
                valor = valor.Substring(1, valor.Length - 2);
            }
            return "'" + valor.Replace("\\", "\\\\").Replace("'", "''") + "'";
        }

        /// <summary>
        /// Counts untransmitted sale rows, further limited by FiltroGeral, and returns 0 when the
        /// reader yields no row.
        /// </summary>
        public static long TotalVendasPendentes()
        {
            long qtde = 0;
            try
            {
                string filtroWhere = "select count(id) qtde from scanntech_venda_logs where venda_transmitida = 0";
                filtroWhere += Constants.FiltroGeral;

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        if (dr.Read())
                        {
                            qtde = dr.GetInt64(dr.GetOrdinal("qtde"));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            return qtde;
        }

        /// <summary>
        /// Same count for sale rows in error state 2, also limited by FiltroGeral.
        /// </summary>
        public static long TotalErrosPorSituacao()
        {
            long qtde = 0;
            try
            {
                string filtroWhere = "select count(id) qtde from scanntech_venda_logs where venda_transmitida = 2";

                filtroWhere += Constants.FiltroGeral;

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        if (dr.Read())
                        {
                            qtde = dr.GetInt64(dr.GetOrdinal("qtde"));
                        }
                    }
                }

            }
            catch (Exception e)
            {
                throw e;
            }
            return qtde;
        }

        /// <summary>
        /// Removes duplicate cupom rows for one loja and date. Each group of the same cupom, caixa,
        /// data and loja with more than one row gets one delete. When none of its rows is
        /// transmitted (max and min both 0), only the row whose id the grouped query returned is
        /// deleted, so each call removes one copy per group. Otherwise every copy with
        /// venda_transmitida 1 is deleted, so states 1 and 0 leave the 0 row.
        /// </summary>
        private static void ValidaDuplicidades(DateTime data, string loja)
        {
            try
            {
                string filtroWhere = "select id, cupom, caixa, data, loja, count(cupom) as quantos, " +
                "max(venda_transmitida) transmitida, min(venda_transmitida) naotransmitida " +
                "from scanntech_venda_logs " +
                "where data = '" + Helper.FormataData(data,0) + "' and loja = '" + loja + "' " +
                "group by cupom, caixa, data, loja having quantos > 1";


                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            if (dr.GetString(dr.GetOrdinal("transmitida")) == "0" && dr.GetString(dr.GetOrdinal("naotransmitida")) == "0")
                            {
                                filtroWhere = "delete from scanntech_venda_logs where id = " + dr.GetString(dr.GetOrdinal("id"));
                            }
                            else
                            {
                                filtroWhere = "delete from scanntech_venda_logs where cupom = '" + dr.GetString(dr.GetOrdinal("cupom")) + "' " +
                                "and caixa = '" + dr.GetString(dr.GetOrdinal("caixa")) + "' " +
                                "and data = '" + Helper.FormataData(data,0) + "' " +
                                "and loja = '" + dr.GetString(dr.GetOrdinal("loja")) + "' and venda_transmitida = 1";
                            }
                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Syncs the cancelamento flag of each untransmitted scanntech_venda_logs row for this
        /// loja, caixa and day with the copied sales table. A cupom with no tipo '1' rows there is
        /// set to 1, and one with such rows is set back to 0. Rows already correct get no update,
        /// and rows are read in id order.
        /// </summary>
        private static void AtualizarCancelamentos(string sTabLogVenda,DateTime data, string loja, string caixa)
        {
            try
            {
                string filtroWhere = "select id, cupom, data, caixa, cancelamento from scanntech_venda_logs " +
                "where data = '" + Helper.FormataData(data,0) + "' " +
                "and venda_transmitida = 0 and loja = '" + loja + "' and caixa = '" + caixa + "' order by id";

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Two connections are used because the reader stays open on cn2 for the whole
                    // loop while the per-row lookups in ValidaVendasCupom run on cn.
                    using (IDbConnection cn2 = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (IDataReader dr = RecuperaReader(filtroWhere, cn2, -1,
                        CommandBehavior.Default))
                        {
                            while (dr.Read())
                            {
                                if (ValidaVendasCupom(cn, sTabLogVenda, dr.GetString(dr.GetOrdinal("cupom")),
                                    dr.GetDateTime(dr.GetOrdinal("data")), dr.GetString(dr.GetOrdinal("caixa"))) == 0)
                                {
                                    if (dr.GetString(dr.GetOrdinal("cancelamento")) == "0")
                                    {
                                        filtroWhere = "update scanntech_venda_logs set cancelamento = 1 where id = " +
                                            dr.GetString(dr.GetOrdinal("id"));
                                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
                                    }
                                }
                                else
                                {
                                    if (dr.GetString(dr.GetOrdinal("cancelamento")) == "1")
                                    {
                                        filtroWhere = "update scanntech_venda_logs set cancelamento = 0 where id = " +
                                            dr.GetString(dr.GetOrdinal("id"));

                                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Returns how many rows of the given sales table have tipo '1' for this cupom, data and
        /// caixa, or 0 when HasRow finds none. It runs on the caller's connection.
        /// </summary>
        private static int ValidaVendasCupom(IDbConnection conexao_, string sTabLogVenda, string cupom, DateTime data, string caixa)
        {
            int result = 0; 
            try
            {
                using (IDataReader dr = RecuperaReader("select tipo from " + sTabLogVenda + " " +
                "where cupom = '" + cupom + "' and data = '" + Helper.FormataData(data, 0) + "' " +
                "and caixa = '" + caixa + "' and tipo = '1'", conexao_, -1,
                CommandBehavior.Default))
                {
                    if (EvneNex.DB.DBHelper.HasRow(dr))
                    {
                        result = (int)EvneNex.DB.DBHelper.RecordCountReader(dr);
                    }
                }
            }
            catch (Exception e)
            {
                throw e;
            }
            return result;
        }

        /// <summary>
        /// Fills in codprod where it is 0 by matching codbusca against es1a.es1_codbarra and
        /// writing es1_cod back, with one update per distinct codbusca. Values of codbusca with no
        /// es1a match keep codprod 0.
        /// </summary>
        private static void ValidaCodProdZerado(string logvenda)
        {
            try
            {
                string filtroWhere = "select log.codbusca, es1a.es1_cod from " + logvenda + " log " +
                "inner join es1a on es1a.es1_codbarra = log.codbusca where log.codprod = 0 group by log.codbusca";

                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = RecuperaReader(filtroWhere, cn, -1,
                        CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            filtroWhere = "update " + logvenda + " set codprod = " + dr.GetString(dr.GetOrdinal("es1_cod")) + " " +
                                "where codbusca = '" + dr.GetString(dr.GetOrdinal("codbusca")) + "' and codprod = 0";
                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
                        }
                    }
                }

            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Creates an empty table with the source sales table's structure and copies in the rows
        /// with quant above 0 for this caixa between Inicio and Termino. On failure, the table is
        /// dropped and the error rethrown; otherwise its name is returned.
        /// </summary>
        private static string MontarLogVenda(string sTabLog, DateTime dataInicial, DateTime dataFinal,
            int tipotransmissao, string caixa, string cupom_min, string cupom_max)
        {
            // RetornaNomeTabelaTemporaria receives scann_log followed by the type, for example
            // scann_log1 for sales. ExcluirTabelaTempScanntech later matches the scann_log prefix.
            string result = DBHelper.RetornaNomeTabelaTemporaria(string.Format("scann_log{0}", tipotransmissao));
            try
            {
                string filtroWhere = "create table  " + result + " like " + sTabLog;
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "insert into " + result + " select * from " + sTabLog + " l where l.quant > 0 and " +
                    "l.data between '" + Helper.FormataData(dataInicial,0) + "' and '" + Helper.FormataData(dataFinal,0) + "'" +
                    "and l.caixa = '" + caixa + "'";

                if (tipotransmissao == 1)
                {
                    // cupom_min and cupom_max come from the group's min and max cupom, so for
                    // sales only that group's cupons are copied.
                    filtroWhere += " and l.cupom between " + cupom_min + " and " + cupom_max;
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                return result;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + result, false);
                throw e;
            }
        }

        /// <summary>
        /// Same steps as MontarLogVenda for the payment table, but without the quant filter.
        /// </summary>
        private static string MontarLogFin(string sTabLogFin, DateTime dataInicial, DateTime dataFinal,
            int tipotransmissao, string caixa, string cupom_min, string cupom_max)
        {
            string result = DBHelper.RetornaNomeTabelaTemporaria(string.Format("scann_fin{0}",tipotransmissao));
            try
            {

                string filtroWhere = "create table  " + result + " like " + sTabLogFin;
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "insert into " + result + " select * from " + sTabLogFin + " l where " +
                                "l.data between '" + Helper.FormataData(dataInicial,0) + "' and '" + Helper.FormataData(dataFinal,0) + "' " +
                                "and l.caixa = '" + caixa + "'";

                if (tipotransmissao == 1)
                {
                    filtroWhere += " and l.cupom between " + cupom_min + " and " + cupom_max;
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                return result;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + result, false);
                throw e;
            }
        }

        /// <summary>
        /// Copies this loja's scanntech_venda_logs rows for the caixa and span into a temporary
        /// table. Sales (1) take the cupom range and untransmitted rows only, daily closing (2)
        /// transmitted rows only, and promotion closing (3) rows in every state.
        /// </summary>
        private static string MontarVendaScanntech(int EmpCodigo,DateTime dataInicial, DateTime dataFinal,
            int tipoTransmissao, string caixa, string cupom_min, string cupom_max)
        {
            string result = DBHelper.RetornaNomeTabelaTemporaria(string.Format("scann_vendas{0}", tipoTransmissao));
            try
            {
                string filtroWhere = "create table " + result + " like scanntech_venda_logs";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                // The three added columns sit after the copied ones and receive l.* by position,
                // so the insert depends on scanntech_locais supplying exactly three columns in
                // this order.
                filtroWhere = "alter table " + result + " add emp_codigo int(5) not null default 0";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "alter table " + result + " add codigo_local_scanntech int(5) not null default 0";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "alter table " + result + " add ativo smallint(1) not null default 0";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "insert into " + result + " select v.*, l.* from scanntech_venda_logs v " +
                                "inner join scanntech_locais l on l.emp_codigo = cast(v.loja as signed) " +
                                string.Format("where l.emp_codigo = {0} and v.data between '{1}' ", EmpCodigo, Helper.FormataData(dataInicial,0)) +
                                "and '" + Helper.FormataData(dataFinal,0) + "' and v.caixa = '" + caixa + "'";

                if (tipoTransmissao == 1)
                {
                    filtroWhere += " and v.cupom between " + cupom_min + " and " + cupom_max + " and v.venda_transmitida = 0";
                }

                if (tipoTransmissao == 2)
                {
                    filtroWhere += " and v.venda_transmitida = 1";
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                return result;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + result, false);
                throw e;
            }
        }

        /// <summary>
        /// Copies cancellations from logcancel by empresa code, caixa and date span; for sales the
        /// cupom range also applies.
        /// </summary>
        private static string MontarLogCancel(int EmpCodigo, DateTime dataInicial, DateTime dataFinal, int tipotransmissao,
            string caixa, string cupom_min, string cupom_max)
        {
            string result = DBHelper.RetornaNomeTabelaTemporaria(string.Format("scann_cancel{0}",tipotransmissao));
            try
            {
                string filtroWhere = "create table  " + result + " like logcancel";

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "insert into " + result + " select * from logcancel " +
                            string.Format("where empresa = {0} and data between '{1}' ",EmpCodigo, Helper.FormataData(dataInicial,0)) +
                            "and '" + Helper.FormataData(dataFinal,0) + "' and caixa = '" + caixa + "'";

                if (tipotransmissao == 1)
                {
                    filtroWhere += " and cupom between " + cupom_min + " and " + cupom_max;
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                return result;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + result, false);
                throw e;
            }
        }
        
        /// <summary>
        /// Copies TEF rows by emission date and caixa. When the monthly TEF table does not exist
        /// yet, it is first created with a fixed structure, so a month without TEF data yields an
        /// empty copy instead of a failure.
        /// </summary>
        private static string MontarLogTef(string LogTef, DateTime dataInicial, DateTime dataFinal, int tipotransmissao,
            string caixa, string cupom_min, string cupom_max)
        {
            string result = DBHelper.RetornaNomeTabelaTemporaria(string.Format("scann_tef{0}",tipotransmissao));
            string filtroWhere = "";
            try
            {
                if (!EvneNex.DB.DBHelper.TabelaExistente(LogTef))
                {
                    filtroWhere = "create table  if not exists " + LogTef + " (status smallint(1) not null default 0, caixa varchar(3) not null default '', cupom varchar(6) not null default '', empresa smallint(3) not null default 1, emissao date, hora time null default null, nsu varchar(40) not null default '', nsusitef varchar(15) not null default '', valor decimal(16,3) not null default 0, parcelas smallint(2) not null default '1', bin varchar(6) not null default '', tipo smallint(1) not null default 0, mode smallint(4) not null default 0, modedesc varchar(100) not null default '', bandeira int(5) not null default 0, instituicao varchar(100) not null default '', autorizadora int(5) not null default 0, operador int(6) not null default 0, cupom_tef varchar(6) not null default '', dtcancel date null default null, origem smallint(1) not null default 0, carteira smallint(3) not null default 0, dttransacao date null default null, autorizacao varchar(100) null default '', cod_estabelecimento varchar(50) null default '', num_cartao_fatura varchar(20) not null default 0, num_fatura varchar(6) not null default 0, cg1_cod int(10) not null default 0, cpf_cod varchar(14) not null default 0, ultimos_digitos_cartao varchar(4) not null default '', seq int(11) not null auto_increment, primary key (caixa, empresa, emissao, nsu, carteira), unique index seq (seq), index index1 (nsu, emissao), index index2 (caixa, cupom, empresa, emissao, nsusitef), index index3 (caixa, nsusitef, empresa, emissao))";
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);
                }

                filtroWhere = "create table  " + result + " like " + LogTef;
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                filtroWhere = "insert into " + result + " select * from " + LogTef + " l where " +
                            "l.emissao between '" + Helper.FormataData(dataInicial,0) + "' and '" + Helper.FormataData(dataFinal,0) + "' " +
                            "and l.caixa = '" + caixa + "'";

                if (tipotransmissao == 1)
                {
                    filtroWhere += " and l.cupom between " + cupom_min + " and " + cupom_max;
                }

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(filtroWhere, false);

                // If the source table lacked ultimos_digitos_cartao, the column is added to the
                // copy, so the copy always has it.
                if (!EvneNex.DB.DBHelper.ExisteCampoTabela(result, "ultimos_digitos_cartao"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("alter table " + result + " add ultimos_digitos_cartao varchar(4) not null default ''", false);
                }
                return result;
            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + result, false);
                throw e;
            }
        }

        /// <summary>
        /// Drops each temporary table named in log, checking every name against the prefix its
        /// Montar* method gave. Source tables such as logcancel or the log...venda tables therefore
        /// are not dropped here. Empty or null names are skipped, and errors are rethrown
        /// unchanged.
        /// </summary>
        public void ExcluirTabelaTempScanntech(ScanntechVendaLog log)
        {
            try
            {
                if ((!string.IsNullOrEmpty(log.TabelaVenda)) && log.TabelaVenda.StartsWith("scann_log"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + log.TabelaVenda, false);
                }

                if ((!string.IsNullOrEmpty(log.TabelaLogScanntech)) && log.TabelaLogScanntech.StartsWith("scann_vendas"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + log.TabelaLogScanntech, false);
                }

                if ((!string.IsNullOrEmpty(log.TabelaCancelamento)) && log.TabelaCancelamento.StartsWith("scann_cancel"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + log.TabelaCancelamento, false);
                }

                if ((!string.IsNullOrEmpty(log.TabelaFinalizacao)) && log.TabelaFinalizacao.StartsWith("scann_fin"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + log.TabelaFinalizacao, false);
                }

                if ((!string.IsNullOrEmpty(log.TabelaLogTef)) && log.TabelaLogTef.StartsWith("scann_tef"))
                {
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("drop table if exists " + log.TabelaLogTef, false);
                };

            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}
