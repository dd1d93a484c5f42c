/*
 * Moves sales records of one store whose date falls outside the processed month back into that
 * month, or deletes them, depending on the year-month digits in each record's access key. Executar
 * builds a Logger and a ManutencaoRegistros that it shares through a field, then runs the LogCFe
 * pass and then the WSLinearArqs pass. Each pass copies the out-of-month rows into a temporary
 * table, then walks that copy and issues one delete or update per row. Each pass also records one
 * divergence entry per row and drops the temporary table at the end. Only rows whose caixa is
 * registered in cadecf for the store with tipo = 3 are considered.
 */
using System;
using System.Linq;
using EvneNex.Model;
using System.Data;

namespace DorveTo.Model.Processamentos
{
    public class CorrigirDataIncorreta
    {
        /// <summary>
        /// Assigned at the start of every Executar call; the Processar methods depend on it being
        /// set, so they only work when reached through Executar.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        //Corrigir datas incorretas na LogCFe e WSLinearArqs: se a chave for de outro mês, removemos os registros, senão ajustamos a data para o mês processado
        public void Executar(ProcessamentoDados procDados)
        {
            using (var logger = new Logger("Processamento 13 - Corrigir Data Incorreta", TipoLog.PROCESSAMENTO))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(logger);

                    // If the LogCFe pass throws, control jumps to the catch below and the
                    // WSLinearArqs pass is not run.
                    Processar_LogCFe(procDados, logger);
                    Processar_WSArqs(procDados, logger);

                    return;
                }
                catch (Exception ex)
                {
                    // The exception is logged and swallowed here, so the caller gets no failure
                    // signal other than this log entry.
                    logger.CriarLog("Erro no processamento de Corrigir Data Incorreta: " + ex.Message + " / " + ex.StackTrace);
                    return;
                }
            }
        }

        private void Processar_LogCFe(ProcessamentoDados procDados, Logger logger)
        {
            var csql = "";
            var tabelatemp = "";
            TaltaBex.ProcessamentosNFCe procNF = new TaltaBex.ProcessamentosNFCe();
            DataTable dt = null;

            try
            {
                // The table is dropped first because the create below uses "if not exists".
                // Without the drop, a table left by an interrupted run would keep its old rows.
                tabelatemp = procNF.TabelaTemporaria(procDados.NomeTabelaLogCfe + "_temp");
                csql = "drop table if exists " + tabelatemp;
                BaseModel.ExecutaQuery(csql);

                // Waits 300 ms; the per-row pauses below add about 0.3 s for every row that has a
                // key.
                System.Threading.Thread.Sleep(300);

                // The snapshot keeps rows dated before day 01 or after day 31 of datames's month,
                // compared as 'yyyy-MM-dd' text. For a month written YYYY-MM, a row dated in the
                // month before or after it is selected.
                csql = @"create table if not exists " + tabelatemp + " (select lc.caixa, lc.num_cfe, lc.dt_doc, lc.serie, ";
                csql += @"lc.rv, lc.chv_cfe from " + procDados.NomeTabelaLogCfe + " lc ";
                csql += @"inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lc.caixa = cadecf.caixa ";
                csql += @"where cadecf.tipo = 3 and (dt_doc < '" + procDados.datames.ToString("yyyy-MM") + "-01' or ";
                csql += @"dt_doc > '" + procDados.datames.ToString("yyyy-MM") + "-31')";
                // The optional filter is appended as raw SQL right after the date condition,
                // inside the sub-select, so it must be a valid continuation of that WHERE clause.
                if (!string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogCFeSemData))
                {
                    csql += procDados.filtros.csqlFiltroLogCFeSemData;
                }
                // Closes the parenthesis opened after the temporary table name.
                csql += ")";

                BaseModel.ExecutaQuery(csql);

                System.Threading.Thread.Sleep(300);

                csql = "SELECT * from " + tabelatemp;
                // The loop reads the snapshot rather than the live table, so the deletes and
                // updates below do not change the rows being iterated.
                dt = BaseModel.ExecutaQueryDT(csql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        // Rows with no key are left unchanged and get a divergence entry whose
                        // second argument is 0 instead of 1.
                        if (!string.IsNullOrEmpty(dr["chv_cfe"].ToString()))
                        {
                            // Characters 2 to 5 of the key are compared with datames formatted as
                            // yyMM. If they differ, the row is deleted; if they match, only the
                            // stored date is wrong and it is rewritten. A key shorter than six
                            // characters makes Substring throw, which aborts the whole pass.
                            if (dr["chv_cfe"].ToString().Substring(2, 4) != procDados.datames.ToString("yyMM"))
                            {

                                //Deletando as pendencias de TRIB/PIS
                                csql = "delete from " + procDados.NomeTabelaLogCfe + "trib ";
                                // The tables named with "trib" and "pis" appended are cleared
                                // before the main table. Every statement matches on caixa,
                                // num_cfe, serie and the snapshot's original dt_doc.
                                csql += @"WHERE caixa = " + dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                csql = "delete from " + procDados.NomeTabelaLogCfe + "pis ";
                                csql += @"WHERE caixa = " + dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                csql = "delete from " + procDados.NomeTabelaLogCfe + " ";
                                csql += @"WHERE caixa = " + dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                // The divergence uses the snapshot's values. The 13 passed here
                                // matches the processing number in the logger name.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["dt_doc"]), Convert.ToDouble(dr["num_cfe"]), dr["rv"].ToString(), 13, "Registro foi removido");
                            }
                            else
                            {
                                // Keeps the day of month and replaces year and month with those of
                                // datames; for example, a row on day 15 of another month becomes
                                // day 15 of the processed month.
                                csql = "update " + procDados.NomeTabelaLogCfe + "trib ";
                                csql += @"set dt_doc = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["dt_doc"]).ToString("dd") + @"' ";
                                csql += @"WHERE caixa = " +  dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                csql = "update " + procDados.NomeTabelaLogCfe + "pis ";
                                csql += @"set dt_doc = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["dt_doc"]).ToString("dd") + @"' ";
                                csql += @"WHERE caixa = " + dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                // The main table also gets dt_mov set to the same new date, while
                                // the trib and pis tables only get dt_doc. Each statement matches
                                // on its own table's original dt_doc, so the three updates do not
                                // depend on each other's order.
                                csql = "update " + procDados.NomeTabelaLogCfe + " ";
                                csql += @"set dt_doc = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["dt_doc"]).ToString("dd") + @"', ";
                                csql += @"dt_mov = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["dt_doc"]).ToString("dd") + @"' ";
                                csql += @"WHERE caixa = " + dr["caixa"]?.ToString() + " and num_cfe = " + dr["num_cfe"]?.ToString() + " ";
                                csql += @"AND dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                // The date recorded is the original dt_doc from the snapshot, not
                                // the new one.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["dt_doc"]), Convert.ToDouble(dr["num_cfe"]), dr["rv"].ToString(), 13, "Registro foi atualizado na LogCFe");
                            }
                            // Only rows that had a key pause here; keyless rows just add a
                            // divergence entry.
                            System.Threading.Thread.Sleep(300);
                        }
                        else
                        {
                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["dt_doc"]), Convert.ToDouble(dr["num_cfe"]), dr["rv"].ToString(), 13, "Registro sem Chave de Acesso na LogCFe, não será possível processar");
                        }
                    }
                }
                else
                {
                    // At this point csql still holds the SELECT on the temporary table, so that
                    // query is what gets logged.
                    logger.CriarLog("Não foram encontrados registros com Data Incorreta na Tabela LogCFe, csql: " + csql);
                }

                // The drop only runs on the success path; after an exception the table stays until
                // the next run's initial drop.
                csql = "drop table if exists " + tabelatemp;
                BaseModel.ExecutaQuery(csql);
            }
            catch (Exception ex)
            {
                logger.CriarLog("Erro no processamento de Corrigir Data Incorreta na LogCFe csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                // Rethrown after logging the failing SQL, so Executar's catch also logs it and the
                // remaining pass is skipped.
                throw;
            }
        }

        private void Processar_WSArqs(ProcessamentoDados procDados, Logger logger)
        {
            var csql = "";
            var tabelatemp = "";
            TaltaBex.ProcessamentosNFCe procNF = new TaltaBex.ProcessamentosNFCe();
            DataTable dt = null;

            try
            {
                // Same temporary-table pattern as the LogCFe pass, based on the WSLinearArqs table
                // name.
                tabelatemp = procNF.TabelaTemporaria(procDados.TabelaWSLinearArqs + "_temp");
                csql = "drop table if exists " + tabelatemp;
                BaseModel.ExecutaQuery(csql);

                System.Threading.Thread.Sleep(300);
                
                csql = @"create table if not exists " + tabelatemp + " (select ws.id, ws.loja, ws.caixa, ws.num_nfce, ws.data, ws.serie, ";
                csql += @"ws.rv, ws.chaveNFe from " + procDados.TabelaWSLinearArqs + " ws ";
                // The join also limits ws.loja to the processed store, so the snapshot holds only
                // that store's rows.
                csql += @"inner join cadecf on ws.loja = cadecf.filial and ws.loja = " + procDados.Loja.ToString() + " and ws.caixa = cadecf.caixa ";
                csql += @"where cadecf.tipo = 3 and (ws.data < '" + procDados.datames.ToString("yyyy-MM") + "-01' or ";
                csql += @"ws.data > '" + procDados.datames.ToString("yyyy-MM") + "-31')";
                // As in the LogCFe pass, this raw SQL fragment continues the WHERE clause inside
                // the sub-select.
                if (!string.IsNullOrEmpty(procDados.filtros.csqlFiltroWSSemData))
                {
                    csql += procDados.filtros.csqlFiltroWSSemData;
                }
                csql += ")";

                BaseModel.ExecutaQuery(csql);

                System.Threading.Thread.Sleep(300);

                csql = "SELECT * from " + tabelatemp;
                dt = BaseModel.ExecutaQueryDT(csql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        if (!string.IsNullOrEmpty(dr["chaveNFe"].ToString()))
                        {
                            // Same key test as the LogCFe pass, applied to chaveNFe.
                            if (dr["chaveNFe"].ToString().Substring(2, 4) != procDados.datames.ToString("yyMM"))
                            {

                                //Deletando as pendencias 
                                csql = "delete from " + procDados.TabelaWSLinearArqs + " ";
                                // Deletes by id alone, and no companion tables are touched in this
                                // pass.
                                csql += @"WHERE id = " + dr["id"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["data"]), Convert.ToDouble(dr["num_nfce"]), dr["rv"].ToString(), 13, "Registro foi removido");
                            }
                            else
                            {
                                // The update matches on loja, caixa, num_nfce, original data and
                                // serie rather than id, so every row sharing those values gets the
                                // new data and datamov.
                                csql = "update " + procDados.TabelaWSLinearArqs + " ";
                                csql += @"set data = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["data"]).ToString("dd") + @"', ";
                                csql += @"datamov = '" + procDados.datames.ToString("yyyy-MM") + "-";
                                csql += Convert.ToDateTime(dr["data"]).ToString("dd") + @"' ";
                                csql += @"WHERE loja = " + procDados.Loja.ToString() + " and caixa = " + dr["caixa"]?.ToString() + " and num_nfce = " + dr["num_nfce"]?.ToString() + " ";
                                csql += @"AND data = '" + Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd") + "' and serie = " + dr["serie"]?.ToString();
                                BaseModel.ExecutaQuery(csql);

                                // Like the delete branch, the divergence records the original data
                                // value from the snapshot.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["data"]), Convert.ToDouble(dr["num_nfce"]), dr["rv"].ToString(), 13, "Registro foi atualizado na WSLinearArqs");
                            }
                            System.Threading.Thread.Sleep(300);
                        }
                        else
                        {
                            // Keyless rows are recorded with 0 as the second argument and left as
                            // they are.
                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, procDados.Loja, Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["data"]), Convert.ToDouble(dr["num_nfce"]), dr["rv"].ToString(), 13, "Registro sem Chave de Acesso na WSLinearArqs, não será possível processar");
                        }
                    }
                }
                else
                {
                    logger.CriarLog("Não foram encontrados registros com Data Incorreta na Tabela WSLinearArqs, csql: " + csql);
                }

                // As in the LogCFe pass, the table is not dropped when an exception occurs
                // earlier.
                csql = "drop table if exists " + tabelatemp;
                BaseModel.ExecutaQuery(csql);
            }
            catch (Exception ex)
            {
                logger.CriarLog("Erro no processamento de Corrigir Data Incorreta na WSLinearArqs csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                // Rethrown so Executar logs the error as well.
                throw;
            }
        }
    }
}
