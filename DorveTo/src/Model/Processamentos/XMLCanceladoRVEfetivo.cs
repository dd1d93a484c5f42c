/*
 * Finds, day by day over procDados.MinDias to MaxDias of the month in procDados.datames, the sales
 * that match processing 14's case and passes each one to ManutencaoRegistros. Executar builds a
 * ManutencaoRegistros tied to its logger and then runs two scans in order. Processar_WSArqs joins
 * LogFin with the month's WSLinearArqs table and checks the fn1 titles, while Processar_LogCFe
 * joins LogFin with the store's LogCFe table. Each sale either goes to
 * ProcessarDivergenciaWSLogCFe or is written as a divergence record with a reason. Row errors are
 * recorded and skipped, while day-level errors end that scan.
 */
using System;
using System.Data;
using System.Linq;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Processamento 14 - Ambiguidade XML Cancelado + RV efetivo.
    /// </summary>
    public class XMLCanceladoRVEfetivo
    {
        /// <summary>
        /// Created anew in each Executar call around that call's logger, so both scans write
        /// through the same logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        public void Executar(ProcessamentoDados procDados)
        {
            using (EvneNex.Model.Logger logger = new EvneNex.Model.Logger("Processamento 14 - XML Cancelado RV Efetivo", EvneNex.Model.TipoLog.Processamentos))
            {
                _manutencaoRegistros = new ManutencaoRegistros(logger);

                // An exception in the WSArqs scan is caught below, so the LogCFe scan does not run
                // in that case.
                try
                {
                    // Primeiro processamento, buscar desde o WSLinearArqs
                    Processar_WSArqs(procDados, logger);

                    // Segundo processamento, buscar desde o LogCFe
                    Processar_LogCFe(procDados, logger);
                }
                catch (Exception ex)
                {
                    // Errors are logged and not rethrown, so Executar returns normally even after
                    // a failed scan.
                    logger.CriarLog("Erro no processamento de XML Cancelado RV Efetivo: " + ex.Message + " / " + ex.StackTrace);
                }
            }
        }

        /// <summary>
        /// For each day, selects LogFin rows of tipo 3 joined to WS files with tipo_arq 1 or 2,
        /// status_arq 2 and nfedevol 0, on registers whose cadecf tipo is 3. It then looks up fn1
        /// before deciding how to record each sale.
        /// </summary>
        private void Processar_WSArqs(ProcessamentoDados procDados, EvneNex.Model.Logger logger)
        {
            try
            {
                string csql = "";

                // Processa os dias do mês para saber se o histórico da LogFin possui alguma venda processada com RV na LogCFe
                for (int iDia = procDados.MinDias; iDia <= procDados.MaxDias; iDia++)
                {
                    // The qtd subquery counts WS rows that share the store, date, register, series
                    // and NFC-e number. HAVING QTD = 1 below keeps only numbers that appear once,
                    // and GROUP BY data, caixa, cupom reduces repeated join matches to one row per
                    // sale.
                    csql = "SELECT ws.num_nfce, ws.chavenfe, ws.serie, ws.id, ws.tipo_arq, lf.data,lf.caixa,lf.cupom, lf.tipo,";
                    csql += "(SELECT COUNT(*) FROM " + procDados.TabelaWSLinearArqs + " WHERE loja = ws.loja AND DATA = ws.`data` AND ";
                    csql += "caixa = ws.caixa AND serie = ws.serie AND num_nfce = ws.num_nfce) AS qtd from " + procDados.NomeTabelaLogFin + " lf ";
                    csql += "INNER JOIN " + procDados.TabelaWSLinearArqs + " ws on lf.caixa = ws.caixa ";
                    csql += "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";
                    csql += "AND lf.data = ws.data AND lf.cupom = ws.rv ";
                    // The padded filtros.loja is inserted without quotes, so "007" is read as the
                    // number 7.
                    csql += "where ws.nfedevol = 0 and ws.loja = " + procDados.filtros.loja + " and cadecf.tipo = 3 and ws.tipo_arq in(1,2) and ws.status_arq = 2 and lf.tipo = 3";
                    // The extra LogFin filter is appended as raw SQL after the WHERE conditions,
                    // so it has to begin with a connector such as AND; both branches then add the
                    // same single-day condition.
                    if (procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogFinSemData))
                    {
                        csql += procDados.filtros.csqlFiltroLogFinSemData;
                        // The day is built as yyyy-MM plus a two-digit day, so iDia 7 ends the
                        // date with "-07".
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    else
                    {
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    csql += " GROUP BY DATA,caixa,cupom HAVING QTD = 1";

                    DataTable dtVendas = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                    if (dtVendas != null && dtVendas.Rows.Count > 0)
                    {
                        foreach (DataRow rw in dtVendas.Rows)
                        {
                            try
                            {
                                // csql is reused for the fn1 condition, so from here on the catch
                                // below logs this condition rather than the day query.
                                csql = "fn1_empresa = " + procDados.filtros.loja + " AND ";
                                csql += "fn1_emissao = '" + Convert.ToDateTime(rw["data"]).ToString("yyyy-MM-dd") + "' AND ";
                                // caixa and cupom are matched as zero-padded text: register 5 and
                                // receipt 1234 become '005' and '001234'.
                                csql += "caixa = '" + Convert.ToInt64(rw["caixa"]).ToString("000") + "' AND ";
                                csql += "cupom = '" + Convert.ToInt64(rw["cupom"]).ToString("000000") + "'";
                                csql += " AND fn1_dtbaixa IS NOT null";

                                double numTituloBaixado = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("fn1", csql, "fn1_num"));

                                // A result of 0 is taken as no settled title, and the sale goes to
                                // correction with its WS file id. A non-zero fn1_num only produces
                                // a divergence record that quotes that number.
                                if (numTituloBaixado == 0)
                                {
                                    _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, EvneNex.Model.TipoProcessamento.XMLCanceladoRVEfetivo, Convert.ToInt32(procDados.filtros.loja), Convert.ToDateTime(rw["data"]), 
                                        Convert.ToInt32(rw["caixa"]), Convert.ToInt32(rw["serie"]), Convert.ToInt64(rw["num_nfce"]), rw["cupom"].ToString(), Convert.ToDouble(rw["id"]));
                                }
                                else
                                {
                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]),
                                                                                                    Convert.ToInt32(rw["serie"]), Convert.ToDateTime(rw["data"]), Convert.ToInt64(rw["num_nfce"]), rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLCanceladoRVEfetivo,
                                                                                                    "Registro já baixado no financeiro, fn1_num: " + numTituloBaixado.ToString(), Convert.ToDouble(rw["id"]));
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.CriarLog("Erro ao processar registro de XML Cancelado RV Efetivo, csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                                // The fallback record uses 0 for series and document number, since
                                // those conversions may be what failed; the loop then goes on to
                                // the next row.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]),
                                                0, rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLCanceladoRVEfetivo, ex.Message);
                            }
                        }

                        dtVendas.Dispose();
                    }
                    else
                    {
                        // An empty day is logged with its query for tracing and is not treated as
                        // an error.
                        logger.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Dia: " + iDia.ToString() + " / Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com XML Cancelado RV efetivo na WSArqs csql = " + csql);
                    }

                    // Aguarda o processamento para evitar incompatibilidade com algumas operações em outras sessões
                    if (iDia < procDados.MaxDias)
                        System.Threading.Thread.Sleep(500);
                }
            }
            catch (Exception ex)
            {
                // A failure outside the per-row try, such as the day query itself, ends the
                // remaining days, and Executar catches the rethrow.
                logger.CriarLog("Erro no processamento de XML Cancelado RV Efetivo: " + ex.Message + " / " + ex.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// For each day, joins LogFin rows of tipo 3 with CF-e rows that have cod_sit '02' and
        /// nfe_devol 0. The match is on register, date (dt_doc) and receipt (rv), limited to cadecf
        /// registers of type 3 in the store.
        /// </summary>
        private void Processar_LogCFe(ProcessamentoDados procDados, EvneNex.Model.Logger logger)
        {
            try
            {
                string csql = "";

                // Processa os dias do mês para saber se o histórico da LogFin possui alguma venda processada com RV na LogCFe
                for (int iDia = procDados.MinDias; iDia <= procDados.MaxDias; iDia++)
                {
                    csql = "SELECT lc.num_cfe, lc.chv_cfe, lc.serie, lf.data,lf.caixa,lf.cupom, lf.tipo, lc.dt_doc, lc.rv from " + procDados.NomeTabelaLogFin + " lf ";
                    csql += "INNER JOIN " + procDados.NomeTabelaLogCfe + " lc on lf.caixa = lc.caixa ";
                    csql += "AND lf.data = lc.dt_doc AND lf.cupom = lc.rv ";
                    // Uses the numeric procDados.Loja here, unlike the padded filtros.loja used in
                    // the WSArqs scan.
                    csql += "inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lc.caixa = cadecf.caixa ";
                    csql += "where lc.nfe_devol = 0 and lc.cod_sit = '02' and lf.tipo = 3 and cadecf.tipo = 3";
                    if (procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogFinSemData))
                    {
                        csql += procDados.filtros.csqlFiltroLogFinSemData;
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    else
                    {
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    // There is no HAVING here, so a sale matched by several CF-e rows appears once
                    // per date, register and receipt.
                    csql += " GROUP BY DATA,caixa,cupom";

                    DataTable dtVendas = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                    if (dtVendas != null && dtVendas.Rows.Count > 0)
                    {
                        foreach (DataRow rw in dtVendas.Rows)
                        {
                            try
                            {
                                // Reads the character at zero-based index 34 of the access key,
                                // which the inline comment treats as the emission type. A key
                                // shorter than 35 characters throws, and the row catch handles it.
                                if (rw["chv_cfe"].ToString().Substring(34, 1) == "1") // Verifica se é emissao normal
                                {
                                    //se for emissão normal não atualiza quando houver mais de um cfe com o mesmo cupom
                                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.rv, lc.vl_cfe, COUNT(lc.rv) AS qt ";
                                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                                    csql += "WHERE lc.caixa = "+ rw["caixa"] + " and lc.serie = "+ rw["serie"] + " ";
                                    csql += "and lc.dt_doc = '" + Convert.ToDateTime(rw["dt_doc"]).ToString("yyyy-MM-dd") + "' and lc.rv = " + rw["rv"] + " ";
                                    csql += "GROUP BY lc.dt_doc,lc.caixa,lc.serie,lc.rv,lc.vl_cfe ";
                                    csql += "HAVING qt > 1";

                                    // Any row returned means the receipt has more than one CF-e
                                    // with the same date, register, series and value, and such a
                                    // sale is skipped without any record.
                                    DataTable dtQtdCupons = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                                    if (dtQtdCupons != null && dtQtdCupons.Rows.Count > 0)
                                    {
                                        dtQtdCupons.Dispose();
                                        // continue leaves the try normally and moves on to the
                                        // next row of dtVendas.
                                        continue;
                                    }
                                    dtQtdCupons?.Dispose();
                                }

                                // The id argument is 0 because this scan has no WSLinearArqs row,
                                // and the document number comes from num_cfe.
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, EvneNex.Model.TipoProcessamento.XMLCanceladoRVEfetivo,
                                                        Convert.ToInt32(procDados.filtros.loja), Convert.ToDateTime(rw["data"]), 
                                                        Convert.ToInt32(rw["caixa"]), Convert.ToInt32(rw["serie"]), Convert.ToInt64(rw["num_cfe"]),
                                                        rw["cupom"].ToString(), 0);
                            }
                            catch (Exception ex)
                            {
                                logger.CriarLog("Erro ao processar registro de XML Cancelado RV Efetivo, csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                                // This is the same fallback as in the WSArqs scan, and the logged
                                // csql may be the duplicate-count query if the failure came after
                                // it was built.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]),
                                                0, rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLCanceladoRVEfetivo, ex.Message);
                            }
                        }

                        dtVendas.Dispose();
                    }
                    else
                    {
                        logger.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Dia: " + iDia.ToString() + " / Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com XML Cancelado RV efetivo na LogCFe localizado csql = " + csql);
                    }

                    // Aguarda o processamento para evitar incompatibilidade com algumas operações em outras sessões
                    if (iDia < procDados.MaxDias)
                        System.Threading.Thread.Sleep(500);
                }
            }
            catch (Exception ex)
            {
                logger.CriarLog("Erro no processamento de XML Cancelado RV Efetivo: " + ex.Message + " / " + ex.StackTrace);
                // Rethrows so that the failure reaches the caller, and the remaining days are not
                // scanned.
                throw;
            }
        }
    }
}
