/*
 * Finds NFC-e notes stored more than once for the same store, cash register, number and series,
 * first in the WS files table and then in the LogCFe table, and deletes the surplus rows. It then
 * passes each affected note to ManutencaoRegistros, either for divergence reprocessing or to
 * record a divergence. Executar creates the logger and the shared ManutencaoRegistros instance,
 * then runs Processar_WSArqs before Processar_LogCFe. Each step copies the source rows for
 * registers that cadecf marks as tipo 3 into a temporary table, indexes it and groups it to find
 * duplicates. Deletions always hit the real table, never the copy.
 */
using System;
using System.Collections.Generic;
using System.Data;
using EvneNex.DB;
using EvneNex.Model;
namespace DorveTo.Model.Processamentos
{
    public class CorrigirRegDuplicado
    {
        /// <summary>
        /// Shared by both processing methods and set anew at the start of each Executar call. The
        /// private processing methods run only from Executar, after it is set.
        /// </summary>
        ManutencaoRegistros _manutencaoRegistros;
        /// <summary>
        /// Runs the WS correction before the LogCFe one inside one logger scope. Both steps catch
        /// and log their own errors, so a failure in the WS step does not stop the LogCFe step. The
        /// catch here logs what escapes them, such as an error building ManutencaoRegistros or
        /// dropping the copy inside the WS step's handler.
        /// </summary>
        public void Executar(ProcessamentoDados procDados)
        {
            using (Logger logger = new Logger("Processamento 12 - Corrigir Registro Duplicado", TipoLog.Processamento))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(logger);

                    Processar_WSArqs(procDados, logger);
                    Processar_LogCFe(procDados, logger);

                }
                catch (Exception processEX)
                {
                    logger.CriarLog("Erro no processamento de NFCes Duplicadas: " + processEX.Message + " / " + processEX.StackTrace);
                }
            }
        }
        /// <summary>
        /// Deduplicates WS rows with tipo_arq 1 to 3 for the configured store. For each duplicated
        /// note it consults the status of each distinct access key and deletes rows according to
        /// that status. It then reprocesses the note when a single row was kept, or records a
        /// divergence entry otherwise.
        /// </summary>
        private void Processar_WSArqs(ProcessamentoDados procDados, Logger logger)
        {
            string csql = "";
            dynamic fil_nf = null;
            dynamic rv_nf = null;
            string ctab_novo = "";
            PainelNFCe painel = new PainelNFCe();
            string csqlFiltro = "";
            TaltaBex.ProcessamentosNFCe processamentosNFCe = new TaltaBex.ProcessamentosNFCe();

            List<WSLacuna> lstNFesConsultadas = null;
            
            PainelNFCe svNFCe = new PainelNFCe();
            bool lExcluiu;
            int qtd;
            try
            {
                //Criar uma tabela temporaria para evitar problemas de lock
                ctab_novo = processamentosNFCe.TabelaTemporaria(procDados.TabelaWSLinearArqs + "_temp");

                // Drops any leftover table with this name before creating the copy.
                csql = "drop table if exists " + ctab_novo;
                BaseModel.ExecutaQuery(csql);

                // The copy keeps only rows of filtros.loja on tipo 3 registers of procDados.Loja.
                // The optional WS filter is appended as raw SQL after the last condition, so it
                // must begin with a connector such as AND.
                csql = "create table if not exists " + ctab_novo + " (select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                csql = csql + "INNER JOIN cadecf on cadecf.filial = " + procDados.Loja + " AND cadecf.caixa = ws.caixa ";
                csql = csql + "where cadecf.tipo = 3 and ws.loja = " + procDados.filtros.loja + " and tipo_arq in(1,2,3)";
                if (!String.IsNullOrEmpty(procDados.filtros.csqlFiltroWS))
                {
                    csql += procDados.filtros.csqlFiltroWS;
                }
                csql += ")";
                BaseModel.ExecutaQuery(csql);

                // Both indexes lead with the columns used by the grouping and by the per-note
                // filter below.
                csql = "CREATE INDEX idx_ws01 on " + ctab_novo + " (loja,caixa,num_nfce,serie)";
                BaseModel.ExecutaQuery(csql);
                csql = "CREATE INDEX idx_ws02 on " + ctab_novo + " (loja,caixa,num_nfce,serie,chaveNFe)";
                BaseModel.ExecutaQuery(csql);

                System.Threading.Thread.Sleep(300);

                // Each result row is one duplicated note, and qtdNFCe is its row count. The other
                // columns, including data and rv used in the divergence calls, come from one of
                // the grouped rows. Series is grouped as a number, so '1' and '001' count as the
                // same series.
                csql = "SELECT ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod, COUNT(num_nfce) as qtdNFCe FROM " + ctab_novo + " ws ";
                if (!String.IsNullOrEmpty(procDados.filtros.csqlFiltroWS))
                {
                    csql = csql + "where 1=1" + procDados.filtros.csqlFiltroWS;
                }
                csql += " GROUP BY loja, caixa, num_nfce, cast(serie as SIGNED) HAVING COUNT(num_nfce) > 1 ORDER BY COUNT(num_nfce) desc";
                DataTable dtUtilizadas = BaseModel.ExecutaQueryDT(csql);
                if (dtUtilizadas != null && dtUtilizadas.Rows.Count > 0)
                {
                    foreach (DataRow drFiliais in dtUtilizadas.Rows)
                    {
                        // Series is converted to an integer here as well, matching the numeric
                        // grouping above.
                        csqlFiltro = "loja = " + Convert.ToInt32(drFiliais["loja"]) + " ";
                        csqlFiltro = csqlFiltro + "and caixa = " + Convert.ToInt32(drFiliais["caixa"]) + " and ";
                        csqlFiltro = csqlFiltro + "num_nfce = " + Convert.ToInt64(drFiliais["num_nfce"]) + " ";
                        csqlFiltro = csqlFiltro + "and serie = " + Convert.ToInt32(drFiliais["serie"]);
                        //Carregar as notas e se for notas duplicadas(chave), vai consultar a chave se já foi transmitida, se foi quebrado em contingencia
                        csql = "select *,min(id) as minimo,count(chaveNFe) as qtdNFCeChaves from " + ctab_novo + " where ";
                        csql = csql + csqlFiltro + " ";
                        csql += "group by chaveNFe order by chaveNFe asc, id asc";
                        // dtNotas holds one row per distinct key, in key order. minimo is the
                        // lowest id among that key's rows, and qtdNFCeChaves is how many rows
                        // share the key.
                        DataTable dtNotas = BaseModel.ExecutaQueryDT(csql);
                        if (dtNotas != null && dtNotas.Rows.Count > 0)
                        {
                            lExcluiu = false;
                            //Deleta as nao aceitas
                            lstNFesConsultadas = new List<WSLacuna>();
                            // qtd is the 1-based position within dtNotas, and a key row is handled
                            // only while qtdNFCe - qtd > 0. Example: 2 rows under two different
                            // keys give 2-1>0 then 2-2=0, so only the first key is handled. 2 rows
                            // under one key give a single handled row.
                            qtd = 1;
                            foreach (DataRow dr in dtNotas.Rows)
                            {
                                WSLacuna obj = new WSLacuna();
                                obj.nLojaNFCe = Convert.ToInt32(dr["loja"]);
                                obj.nCaixa = Convert.ToInt32(dr["caixa"]);
                                obj.lNumNFCeIni = Convert.ToInt64(dr["num_nfce"]);
                                obj.iSerieNFCe = Convert.ToInt32(dr["serie"]);
                                obj.vlrNFCe = Convert.ToDecimal(dr["vlrNFCe"].ToString());
                                obj.chaveNFe = dr["chaveNFe"].ToString();
                                if (Convert.ToInt32(drFiliais["qtdNFCe"]) - qtd > 0)
                                {
                                    // List.Contains relies on WSLacuna's Equals to decide whether
                                    // this note was already handled.
                                    if (lstNFesConsultadas.Contains(obj) == false)
                                    {
                                        // Fills rv_nf by reference with the result of consulting
                                        // this key. Its cStat selects which delete condition is
                                        // appended below.
                                        svNFCe.WsConsultarChaveNFCe(obj.nCaixa,obj.nLojaNFCe, obj.chaveNFe, ref fil_nf, ref rv_nf,obj.lNumNFCeIni, obj.iSerieNFCe, Convert.ToInt64(dr["rv"]), Convert.ToString(dr["data"]), Convert.ToDouble(dr["id"]));

                                        // Deletes run against the real table, not the copy, so
                                        // dtNotas and later groups still show the rows as they
                                        // were before any deletion.
                                        csql = "delete from " + procDados.TabelaWSLinearArqs + " ";
                                        csql = csql + "WHERE loja = " + obj.nLojaNFCe + " ";
                                        csql = csql + "and caixa = " + obj.nCaixa + " ";
                                        csql = csql + "and serie = " + obj.iSerieNFCe + " ";
                                        csql = csql + "and num_nfce = " + obj.lNumNFCeIni + " ";
                                        csql = csql + "and tipo_arq in(1,2,3) ";
                                        // For any of the four listed statuses, rows of the note
                                        // with a different key are deleted and the rows with this
                                        // key stay.
                                        if (rv_nf != null && rv_nf.strRetorno != null && (Convert.ToInt32(rv_nf.strRetorno.cStat) == 100 || Convert.ToInt32(rv_nf.strRetorno.cStat) == 101 || Convert.ToInt32(rv_nf.strRetorno.cStat) == 102 || Convert.ToInt32(rv_nf.strRetorno.cStat) == 150))
                                        {
                                            // Backslashes and single quotes are doubled so the key
                                            // fits inside a quoted SQL literal.
                                            csql = csql + "and chaveNFe <> '" + obj.chaveNFe.Replace("\\", "\\\\").Replace("'", "''") + "' ";
                                            //apenas exclui os registros onde a chave nao é como  a do transmitido, depois processa em correcao parcial
                                            csql = csql + "and id <> " + dr["minimo"]?.ToString();
                                        }
                                        else if (Convert.ToInt32(drFiliais["qtdNFCe"]) - Convert.ToInt32(dr["qtdNFCeChaves"]) >= 1 && qtd < dtNotas.Rows.Count)
                                        {
                                            // Reached when other keys exist for the note and this
                                            // is not the last key row; every row with this key is
                                            // deleted. Example: 3 rows, key A once and key B
                                            // twice. If A's status is not listed, then 3-1>=1 and
                                            // position 1<2, so A's row is deleted.
                                            csql = csql + "and chaveNFe = '" + obj.chaveNFe.Replace("\\", "\\\\").Replace("'", "''") + "' ";
                                        }
                                        else
                                        {
                                            // Deletes every row of the note except the lowest id
                                            // of this key, leaving exactly one. Continuing the
                                            // example, B at position 2 fails 2<2, lands here and
                                            // keeps B's first row.
                                            csql = csql + "and id <> " + dr["minimo"]?.ToString();
                                            lExcluiu = true;
                                        }
                                        logger.CriarLog("Excluindo registro da WSLinearArqs, csql: " + csql);
                                        BaseModel.ExecutaQuery(csql);
                                        lstNFesConsultadas.Add(obj);
                                        System.Threading.Thread.Sleep(300);
                                    }
                                }
                                qtd++;
                            }
                            // lExcluiu is set only by the keep-one branch. In that case the note
                            // is reprocessed through ProcessarDivergenciaWSLogCFe with id 0;
                            // otherwise a divergence entry with code 12 and flag 1 is inserted.
                            if (lExcluiu == true)
                            {
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.CorrigirRegistrosDuplicado, Convert.ToInt32(drFiliais["loja"]), Convert.ToDateTime(drFiliais["data"]), Convert.ToInt32(drFiliais["caixa"]), Convert.ToInt32(drFiliais["serie"]), Convert.ToInt64(drFiliais["num_nfce"]), drFiliais["rv"].ToString(), 0);
                            }
                            else
                            {
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1,Convert.ToInt32(drFiliais["loja"]), Convert.ToInt32(drFiliais["caixa"]), Convert.ToInt32(drFiliais["serie"]), Convert.ToDateTime(drFiliais["data"]), Convert.ToDouble(drFiliais["num_nfce"]), drFiliais["rv"].ToString(), 12, "");
                            }
                        }
                    }
                }
                else
                {
                    logger.CriarLog("Não foram encontrados registros na WSLinearArqs com NFCe Duplicada, csql: " + csql);
                }
                //Deletar a tabela utilizada
                csql = "drop table if exists " + ctab_novo;
                // Drops the copy on success. The catch below repeats the drop on failure, and an
                // error during that drop propagates to Executar.
                BaseModel.ExecutaQuery(csql);
            }
            catch (Exception processEX)
            {
                logger.CriarLog("Erro ao processar Registro Duplicado na WSLinearArqs, csql: " + csql + " / Erro: " + processEX.Message + " / " + processEX.StackTrace);
                //Deletar a tabela utilizada
                csql = "drop table if exists " + ctab_novo;
                BaseModel.ExecutaQuery(csql);
            }
        }

        /// <summary>
        /// Deduplicates the LogCFe table by register, number and series for the configured store's
        /// tipo 3 registers. A duplicated note is deleted in full, with its trib and pis rows, only
        /// when a matching record exists in the WS table or in an inutilization range. Otherwise
        /// nothing is deleted and a divergence is recorded with the reason.
        /// </summary>
        private void Processar_LogCFe(ProcessamentoDados procDados, Logger logger)
        {
            string csql = "";
            PainelNFCe painel = new PainelNFCe();
            string ctab_nova = "";
            double lIdRegistroGerar = 0;
            TaltaBex.ProcessamentosNFCe processamentosNFCe = new TaltaBex.ProcessamentosNFCe();
            try
            {
                //Criar uma tabela temporaria para evitar problemas de lock
                ctab_nova = processamentosNFCe.TabelaTemporaria(procDados.NomeTabelaLogCfe + "_temp");

                csql = "drop table if exists " + ctab_nova;
                BaseModel.ExecutaQuery(csql);

                // The copy takes every LogCFe row of those registers. The date-free filter is
                // applied only in the grouping query below.
                csql = "create table if not exists " + ctab_nova + " (select lc.* from " + procDados.NomeTabelaLogCfe + " lc ";
                csql = csql + "inner join cadecf on cadecf.filial = " + procDados.Loja + " and lc.caixa = cadecf.caixa ";
                csql = csql + @"where cadecf.tipo = 3";
                csql = csql + ")";
                BaseModel.ExecutaQuery(csql);
                
                csql = "CREATE INDEX idx_lc01 on " + ctab_nova + " (caixa,num_cfe,serie)";
                BaseModel.ExecutaQuery(csql);

                System.Threading.Thread.Sleep(300);

                // Each result row is one duplicated note. dt_doc and rv, read later, come from one
                // of its grouped rows.
                csql = "SELECT *, COUNT(num_cfe) FROM " + ctab_nova + " lc ";
                if (!String.IsNullOrEmpty(procDados.filtros.csqlFiltroLogCFeSemData))
                {
                    csql = csql + "where 1=1" + procDados.filtros.csqlFiltroLogCFeSemData;
                }
                csql += " GROUP BY caixa,num_cfe,cast(serie as SIGNED) HAVING COUNT(num_cfe) > 1 ORDER BY COUNT(num_cfe) desc";
                DataTable dtUtilizadas = BaseModel.ExecutaQueryDT(csql);
                if (dtUtilizadas != null && dtUtilizadas.Rows.Count > 0)
                {
                    foreach (DataRow drFiliais in dtUtilizadas.Rows)
                    {
                        // Looks up a WS row id for the same store, number, register and series,
                        // where 0 means no match.
                        lIdRegistroGerar = Convert.ToDouble(DBHelper.LerNome(procDados.TabelaWSLinearArqs, "loja = " + procDados.Loja + " and num_nfce = " + drFiliais["num_cfe"]?.ToString() + " AND caixa = " + drFiliais["caixa"]?.ToString() + " AND serie = " + drFiliais["serie"]?.ToString() + "", "id", "N"));
                        if (lIdRegistroGerar == 0)
                        {
                            // Falls back to the inutilization table, matching when num_cfe lies
                            // between NumINI and NumFIM for the same store, register and series.
                            lIdRegistroGerar = Convert.ToDouble(DBHelper.LerNome("wslinear_fxinut", "filial = " + procDados.Loja + " and " + drFiliais["num_cfe"]?.ToString() + " between NumINI and NumFIM AND caixa = " + drFiliais["caixa"]?.ToString() + " AND serie = " + drFiliais["serie"]?.ToString() + "", "id", "N"));
                        }
                        if (lIdRegistroGerar > 0)
                        {
                            // The trib and pis rows are deleted before the main LogCFe rows. Every
                            // copy of the note is removed and none is kept.
                            csql = "delete from " + procDados.NomeTabelaLogCfe + "trib ";
                            csql = csql + "WHERE caixa = " + drFiliais["caixa"]?.ToString() + " and num_cfe = " + drFiliais["num_cfe"]?.ToString() + " ";
                            csql = csql + "AND serie = " + drFiliais["serie"]?.ToString() + "";
                            BaseModel.ExecutaQuery(csql);
                            csql = "delete from " + procDados.NomeTabelaLogCfe + "pis ";
                            csql = csql + "WHERE caixa = " + drFiliais["caixa"]?.ToString() + " and num_cfe = " + drFiliais["num_cfe"]?.ToString() + " ";
                            csql = csql + "AND serie = " + drFiliais["serie"]?.ToString() + "";
                            BaseModel.ExecutaQuery(csql);
                            csql = "delete from " + procDados.NomeTabelaLogCfe + " ";
                            csql = csql + "WHERE caixa = " + drFiliais["caixa"]?.ToString() + " and num_cfe = " + drFiliais["num_cfe"]?.ToString() + " ";
                            csql = csql + "AND serie = " + drFiliais["serie"]?.ToString() + "";
                            BaseModel.ExecutaQuery(csql);
                            // Only the last of the three delete statements reaches the log.
                            logger.CriarLog("Excluindo registro da LogCFe, csql: " + csql);
                            // The found id is passed on, where the WS step passes 0. The store
                            // argument here is filtros.loja, while the else branch uses
                            // procDados.Loja.
                            _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.CorrigirRegistrosDuplicado, Convert.ToInt32(procDados.filtros.loja), Convert.ToDateTime(drFiliais["dt_doc"]), Convert.ToInt32(drFiliais["caixa"]), Convert.ToInt32(drFiliais["serie"]), Convert.ToInt64(drFiliais["num_cfe"]), drFiliais["rv"].ToString(), lIdRegistroGerar);
                            System.Threading.Thread.Sleep(300);
                        }
                        else
                        {
                            // Records a divergence with flag 0, code 12 and a message stating the
                            // note has no WS record.
                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, procDados.Loja, Convert.ToInt32(drFiliais["caixa"]), Convert.ToInt32(drFiliais["serie"]), Convert.ToDateTime(drFiliais["dt_doc"]), Convert.ToDouble(drFiliais["num_cfe"]), drFiliais["rv"].ToString(), 12, "Registro não existe na WSLinearArqs");
                        }
                    }
                }
                else
                {
                    logger.CriarLog("Não foram encontrados registros na LogCFe com NFCe Duplicada, csql: " + csql);
                }
                //Deletar a tabela utilizada
                csql = "drop table if exists " + ctab_nova;
                BaseModel.ExecutaQuery(csql);
            }
            catch (Exception processEX)
            {
                // Errors are logged with the failing SQL and are not rethrown. This handler does
                // not drop the temporary copy.
                logger.CriarLog("Erro ao processar Registro Duplicado na LogCFe, csql: " + csql + " / Erro: " + processEX.Message + " / " + processEX.StackTrace);
            }
        }
    }
}
