/*
 * Runs eight consistency checks between the LogCFe table and its companion trib and pis tables,
 * whose names are formed by appending "trib" or "pis" to procDados.NomeTabelaLogCfe. Each check is
 * a SQL string with the optional csqlFiltroLogCFe condition spliced into its WHERE clause. For
 * every row a check returns, the document key (dt_doc, caixa, serie, num_cfe) and rv go to
 * ManutencaoRegistros.ProcessarDivergenciaWSLogCFe under
 * TipoProcessamento.DivergenciaVlrCFeXTribPis. The queries run one after another in a fixed order.
 * A ManutencaoRegistros bound to this run's Logger is created first, so its messages land in the
 * same log as the failure message.
 */
using System;
using System.Web;
using System.Data;
using EvneNex;
using EvneNex.Model;
using DorveTo.Model.Processamentos;
using static DorveTo.Model.Processamentos.ManutencaoRegistros;

namespace DorveTo.Model.Processamentos
{
    public class DivergenciaLogCFeTribPis
    {
        /// <summary>
        /// Rebuilt at the start of every Executar call with that call's Logger, so the same
        /// instance serves every check of one run and is not carried over from an earlier run's
        /// disposed logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Returns true only after all eight checks have run and their rows have been passed on.
        /// Any exception is logged with its stack trace and rethrown, so the method never returns
        /// false, and a failure in one check stops the checks after it.
        /// </summary>
        public Boolean Executar(ProcessamentoDados procDados)
        {
            // The using block disposes the logger whether the method returns or rethrows, after
            // the catch has written the failure.
            using (Logger logRetorno = new Logger("Processamento 7 - Divergencia LogCFe x Trib/Pis", TipoLog.Processamento))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(logRetorno);

                    string csql = "";

                    //Verificar LogCFe sem LogCFeTrib
                    csql = "SELECT lc.num_cfe, lc.dt_doc, lc.caixa, lc.serie, lc.rv ";
                    // A left join plus "lt.num_cfe is null" keeps only LogCFe rows that have no
                    // trib row matching on all four key columns. For example, with
                    // NomeTabelaLogCfe = "logcfe" the joined table is "logcfetrib".
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc left join " + procDados.NomeTabelaLogCfe + "trib lt ";
                    csql += "ON lc.dt_doc = lt.dt_doc AND lc.caixa = lt.caixa AND lc.serie = lt.serie and lc.num_cfe = lt.num_cfe ";
                    // Only cod_sit '00' documents must have trib rows here. The filter is appended
                    // with no separator, so csqlFiltroLogCFe must start with its own leading space
                    // and AND, and it must refer to the LogCFe table by the alias lc.
                    csql += "where lc.cod_sit = '00' and lt.num_cfe is null";
                    // An empty filter adds nothing. A null filter also passes this test, and C#
                    // concatenation treats it as an empty string.
                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    // The result is checked for null before use. A null or empty table means
                    // nothing is processed for this check.
                    DataTable dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                // The store number comes from procDados.filtros.loja, not from the
                                // row. Where the WS-based checks pass ws.id as the final argument,
                                // these LogCFe-based checks pass 0. A document that fails several
                                // checks is passed once per check, because nothing here removes
                                // repeats across queries.
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }

                    }

                    //Verificar LogCFe sem LogCFePis
                    csql = "SELECT lc.num_cfe, lc.dt_doc, lc.caixa, lc.serie, lc.rv ";
                    // Same anti-join as the trib check above, run against the pis table.
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc left join " + procDados.NomeTabelaLogCfe + "pis lt ";
                    csql += "ON lc.dt_doc = lt.dt_doc AND lc.caixa = lt.caixa AND lc.serie = lt.serie and lc.num_cfe = lt.num_cfe ";
                    csql += "where lc.cod_sit = '00' and lt.num_cfe is null";
                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    // The same DataTable variable is reused for each check's result.
                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }
                    }

                    //Registros com valor de cfe diferente do trib
                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv, lc.vl_cfe, SUM(t.vl_opr), IF(lc.vl_cfe <> SUM(t.vl_opr),'Divergencia ', 'Correto'),lc.dt_doc ";
                    // Compares each document's header total vl_cfe with the sum of vl_opr over all
                    // of its trib lines.
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "trib t ON lc.num_cfe = t.num_cfe AND lc.caixa = t.caixa AND lc.serie = t.serie and lc.dt_doc = t.dt_doc ";
                    csql += "WHERE lc.cod_sit = '00'";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    // Grouping by the document key makes SUM(t.vl_opr) a per-document total. The
                    // filter is added before GROUP BY because it extends the WHERE clause, so it
                    // may only hold row-level conditions.
                    csql += " GROUP BY lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv ";
                    // HAVING keeps only mismatches. With vl_cfe 10.00 and trib lines of 4.00 and
                    // 5.00, the sum is 9.00 and the document is returned; with lines of 4.00 and
                    // 6.00, it is not. The comparison is exact, so any difference in stored values
                    // counts.
                    csql += "HAVING lc.vl_cfe <> SUM(t.vl_opr);";

                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }
                    }

                    // Same header-total check, summing vl_opr from the pis table instead of the
                    // trib table.
                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv, lc.vl_cfe, SUM(t.vl_opr), IF(lc.vl_cfe <> SUM(t.vl_opr),'Divergencia ', 'Correto'),lc.dt_doc ";
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "pis t ON lc.num_cfe = t.num_cfe AND lc.caixa = t.caixa AND lc.serie = t.serie AND lc.dt_doc = t.dt_doc ";
                    csql += "WHERE lc.cod_sit = '00'";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    csql += " GROUP BY lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv ";
                    csql += "HAVING lc.vl_cfe <> SUM(t.vl_opr);";

                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }
                    }

                    //Registros em LogCFeTrib com cancelamento de item (05) ou cupom fiscal também cancelado (02 e 04)
                    csql = "SELECT lc.dt_doc,lc.caixa,lc.serie,lc.num_cfe, lc.rv ";
                    // An inner join means only documents that still have trib lines are returned.
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "trib t ON t.caixa = lc.caixa AND t.num_cfe = lc.num_cfe AND t.serie = lc.serie AND t.dt_doc = lc.dt_doc ";
                    // Looks for trib lines that remain for documents whose cod_sit is '02', '04'
                    // or '05'. The t.num_cfe <> 0 condition excludes trib rows stored with a zero
                    // number.
                    csql += "WHERE lc.cod_sit in('02','04','05') AND t.num_cfe <> 0 ";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    // GROUP BY collapses the many trib lines of one document into a single row, so
                    // each document is passed once per check. ORDER BY processes them in
                    // document-date order.
                    csql += " GROUP BY lc.dt_doc,lc.caixa,lc.serie,lc.num_cfe,lc.rv ORDER BY lc.dt_doc";


                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }
                    }


                    csql = "SELECT lc.dt_doc,lc.caixa,lc.serie,lc.num_cfe,lc.rv ";
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    // Same cod_sit check, run against the pis table.
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "pis t ON t.caixa = lc.caixa AND t.num_cfe = lc.num_cfe AND t.serie = lc.serie AND t.dt_doc = lc.dt_doc ";
                    csql += "WHERE lc.cod_sit in('02','04','05') AND t.num_cfe <> 0 ";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    csql += " GROUP BY lc.dt_doc,lc.caixa,lc.serie,lc.num_cfe,lc.rv ORDER BY lc.dt_doc";

                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }

                            dtbResultado.Dispose();
                        }
                    }

                    //Registros com valor de ICMS diferente do trib
                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv, lc.vl_icms, SUM(t.vl_icms), IF(lc.vl_icms <> SUM(t.vl_icms),'Divergencia ', 'Correto'),lc.dt_doc ";
                    // Same pattern as the value check, comparing lc.vl_icms with the summed trib
                    // vl_icms for cod_sit '00' documents.
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "trib t ON lc.num_cfe = t.num_cfe AND lc.caixa = t.caixa AND lc.serie = t.serie and lc.dt_doc = t.dt_doc ";
                    csql += "WHERE lc.cod_sit = '00'";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    csql += " GROUP BY lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv ";
                    csql += "HAVING lc.vl_icms <> SUM(t.vl_icms);";

                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }
                        }
                    }

                    //Registros com valor de PIS/COFINS diferente do pis
                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv, lc.vl_pis, SUM(t.vl_pis), IF(lc.vl_pis <> SUM(t.vl_pis),'Divergencia ', 'Correto'),lc.vl_cofins, SUM(t.vl_cofins),lc.dt_doc ";
                    // One query covers both PIS and COFINS against the pis table.
                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + "pis t ON lc.num_cfe = t.num_cfe AND lc.caixa = t.caixa AND lc.serie = t.serie and lc.dt_doc = t.dt_doc ";
                    csql += "WHERE lc.cod_sit = '00'";

                    if (procDados.filtros.csqlFiltroLogCFe != "")
                    {
                        csql += procDados.filtros.csqlFiltroLogCFe;
                    }

                    csql += " GROUP BY lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv ";
                    // The OR in HAVING returns a document when either total differs. For example,
                    // matching PIS totals with a COFINS header of 1.50 against pis lines summing
                    // to 1.40 still returns the document.
                    csql += "HAVING lc.vl_pis <> SUM(t.vl_pis) ";
                    csql += "OR lc.vl_cofins <> SUM(t.vl_cofins) ";

                    dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null)
                    {
                        if (dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaVlrCFeXTribPis, Convert.ToInt32(procDados.filtros.loja),
                                                                                  Convert.ToDateTime(dr["dt_doc"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_cfe"]), dr["rv"].ToString(), 0);
                            }
                        }
                    }

                    // Reached only when all eight checks completed without an exception.
                    return true;
                }
                catch (Exception erro)
                {
                    // The full message and stack trace are written before "throw" rethrows the
                    // original exception with its stack intact for the caller.
                    logRetorno.CriarLog("Falha ao processar Divergência LogCFe com LogCFeTrib e LogCFePis: " + erro.Message + " / " + erro.StackTrace, inLogInterno: false);

                    throw;
                }
            }
        }


    }
}
