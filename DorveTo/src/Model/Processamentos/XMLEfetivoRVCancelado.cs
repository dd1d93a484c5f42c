/*
 * Holds two day-by-day scans for processing 15, the case the class summary describes, and passes
 * the matching sales to ManutencaoRegistros. Processar_WSArqs joins LogFin rows of tipo 2 with the
 * month's WSLinearArqs files of status_arq 1 and consults the fn1 titles table. Processar_LogCFe
 * joins LogFin rows of tipo 2 with LogCFe rows of cod_sit '00' and skips receipts that have
 * duplicate CF-e entries. Both read the store, month, day range and table names from a
 * ProcessamentoDados and log through the Logger they receive. Executar opens a Logger named for
 * processing 15 and disposes it when its using block ends.
 */
using System;
using System.Data;
using System.Linq;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Processamento 15 - XML Efetivo + RV Cancelado: Situação em que o arquivo xml foi gerado como efetivo e está sinalizado como cancelado no financeiro.
    /// </summary>
    public class XMLEfetivoRVCancelado
    {
        /// <summary>
        /// Built with the parameterless constructor when the object is created, so a single
        /// instance serves every call on this object and is not bound to a particular Logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros = new ManutencaoRegistros();

        public void Executar(ProcessamentoDados procDados)
        {
            using (EvneNex.Model.Logger logger = new EvneNex.Model.Logger("Processamento 15 - XML Efetivo RV Cancelado", EvneNex.Model.TipoLog.Processamentos))
            {
            }
        }

        /// <summary>
        /// Follows the same steps as XMLCanceladoRVEfetivo's WS scan but uses status_arq 1 and
        /// lf.tipo 2, and joins cadecf by procDados.Loja and the LogFin register rather than by the
        /// WS store.
        /// </summary>
        private void Processar_WSArqs(ProcessamentoDados procDados, EvneNex.Model.Logger logger)
        {
            try
            {
                string csql = "";

                // Processa os dias do mês para saber se o histórico da LogFin possui alguma venda processada com RV na LogCFe
                for (int iDia = procDados.MinDias; iDia <= procDados.MaxDias; iDia++)
                {
                    // The qtd subquery counts WS rows with the same store, date, register, series
                    // and NFC-e number, and HAVING QTD = 1 below keeps only numbers that appear
                    // once.
                    csql = "SELECT ws.num_nfce, ws.chavenfe, ws.serie, ws.id, ws.tipo_arq, lf.data,lf.caixa,lf.cupom, lf.tipo, ";
                    csql += "(SELECT COUNT(*) FROM " + procDados.TabelaWSLinearArqs + " WHERE loja = ws.loja AND DATA = ws.`data` AND ";
                    csql += "caixa = ws.caixa AND serie = ws.serie AND num_nfce = ws.num_nfce) AS qtd ";
                    csql += "from " + procDados.NomeTabelaLogFin + " lf ";
                    csql += "INNER JOIN " + procDados.TabelaWSLinearArqs + " ws on lf.caixa = ws.caixa ";
                    // cadecf is filtered by the numeric procDados.Loja, while the WS rows are
                    // filtered by the padded filtros.loja, so both have to name the same store for
                    // any row to match.
                    csql += "inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lf.caixa = cadecf.caixa ";
                    csql += "AND lf.data = ws.data AND lf.cupom = ws.rv ";
                    csql += "where ws.nfedevol = 0 and ws.loja = " + procDados.filtros.loja + " and cadecf.tipo = 3 and ws.tipo_arq in(1,2) and ws.status_arq = 1 and lf.tipo = 2";
                    // The extra LogFin filter is appended as raw SQL after the WHERE conditions,
                    // so it has to begin with a connector such as AND; both branches add the same
                    // single-day condition.
                    if (procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogFinSemData))
                    {
                        csql += procDados.filtros.csqlFiltroLogFinSemData;
                        // Produces yyyy-MM followed by a two-digit day, so iDia 9 gives "-09".
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    else
                    {
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    // GROUP BY data, caixa, cupom collapses repeated join matches into one row per
                    // sale before the qtd test is applied.
                    csql += " GROUP BY DATA,caixa,cupom HAVING QTD = 1";
                    DataTable dtVendas = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                    if (dtVendas != null && dtVendas.Rows.Count > 0)
                    {
                        foreach (DataRow rw in dtVendas.Rows)
                        {
                            try
                            {
                                // csql now holds the fn1 condition, and that condition is what the
                                // row catch logs if a later step fails.
                                csql = "fn1_empresa = " + procDados.filtros.loja + " AND ";
                                csql += "fn1_emissao = '" + Convert.ToDateTime(rw["data"]).ToString("yyyy-MM-dd") + "' AND ";
                                // Register and receipt are compared as zero-padded text: 12 and
                                // 345 become '012' and '000345'.
                                csql += "caixa = '" + Convert.ToInt64(rw["caixa"]).ToString("000") + "' AND ";
                                csql += "cupom = '" + Convert.ToInt64(rw["cupom"]).ToString("000000") + "' AND ";
                                csql += "fn1_dtbaixa IS NOT null";

                                double numTituloBaixado = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("fn1", csql, "fn1_num"));

                                // A result of 0 counts as no settled title and sends the sale to
                                // correction with its WS file id. Any other value records a
                                // divergence that quotes the fn1_num.
                                if (numTituloBaixado == 0)
                                {
                                    _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, EvneNex.Model.TipoProcessamento.XMLEfetivoRVCancelado, Convert.ToInt32(procDados.filtros.loja), Convert.ToDateTime(rw["data"]), 
                                        Convert.ToInt32(rw["caixa"]), Convert.ToInt32(rw["serie"]), Convert.ToInt64(rw["num_nfce"]), rw["cupom"].ToString(), Convert.ToDouble(rw["id"]));
                                }
                                else
                                {
                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]), 
                                        Convert.ToInt32(rw["serie"]), Convert.ToDateTime(rw["data"]), Convert.ToInt64(rw["num_nfce"]), rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLEfetivoRVCancelado, 
                                        "Registro já baixado no financeiro, fn1_num: " + numTituloBaixado.ToString(), Convert.ToDouble(rw["id"]));
                                }
                            }
                            catch (Exception ex)
                            {
                                logger.CriarLog("Erro ao processar registro de XML Efetivo RV Cancelado, csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                                // The fallback record puts 0 in series and document number so that
                                // it can still be written when those columns fail to convert.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]),
                                                0, rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLEfetivoRVCancelado, ex.Message);
                            }
                        }

                        dtVendas.Dispose();
                    }
                    else
                    {
                        // An empty day is logged together with its query and processing moves on
                        // to the next day.
                        logger.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Dia: " + iDia.ToString() + " / Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com XML Efetivo RV Cancelado na WSArqs csql = " + csql);
                    }

                    // Aguarda o processamento para evitar incompatibilidade com algumas operações em outras sessões
                    if (iDia < procDados.MaxDias)
                        System.Threading.Thread.Sleep(500);
                }
            }
            catch (Exception ex)
            {
                // A day-level failure stops the remaining days and is passed on to the caller.
                logger.CriarLog("Erro no processamento de XML Efetivo RV Cancelado: " + ex.Message + " / " + ex.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// For each day, joins LogFin rows of tipo 2 with CF-e rows of cod_sit '00' and nfe_devol 0
        /// on register, date (dt_doc) and receipt (rv), limited to cadecf registers of type 3 in
        /// procDados.Loja.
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
                    csql += "inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lc.caixa = cadecf.caixa ";
                    // These values differ from XMLCanceladoRVEfetivo's LogCFe scan, which pairs
                    // cod_sit '02' with lf.tipo 3.
                    csql += "where lc.nfe_devol = 0 and lc.cod_sit = '00' and lf.tipo = 2 and cadecf.tipo = 3 ";
                    if (procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogFinSemData))
                    {
                        csql += procDados.filtros.csqlFiltroLogFinSemData;
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    else
                    {
                        csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", iDia) + "'";
                    }
                    // Returns one row per date, register and receipt, whichever CF-e rows matched
                    // it.
                    csql += " GROUP BY DATA,caixa,cupom";

                    DataTable dtVendas = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                    if (dtVendas != null && dtVendas.Rows.Count > 0)
                    {
                        foreach (DataRow rw in dtVendas.Rows)
                        {
                            try
                            {
                                // Index 34 is the character the inline comment calls the emission
                                // type; keys shorter than 35 characters throw and fall into the
                                // row catch.
                                if (rw["chv_cfe"].ToString().Substring(34, 1) == "1") // Verifica se é emissao normal
                                {
                                    //se for emissão normal não atualiza quando houver mais de um cfe com o mesmo cupom
                                    csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.rv, lc.vl_cfe, COUNT(lc.rv) AS qt ";
                                    csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                                    csql += "WHERE lc.caixa = " + rw["caixa"] + " and lc.serie = " + rw["serie"] + " ";
                                    csql += "and lc.dt_doc = '" + Convert.ToDateTime(rw["dt_doc"]).ToString("yyyy-MM-dd") + "' and lc.rv = " + rw["rv"] + " ";
                                    csql += "GROUP BY lc.dt_doc,lc.caixa,lc.serie,lc.rv,lc.vl_cfe ";
                                    csql += "HAVING qt > 1";

                                    // A returned row means the receipt has more than one CF-e with
                                    // the same date, register, series and value, so the sale is
                                    // skipped and nothing is recorded for it.
                                    DataTable dtQtdCupons = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);

                                    if (dtQtdCupons != null && dtQtdCupons.Rows.Count > 0)
                                    {
                                        dtQtdCupons.Dispose();
                                        continue;
                                    }
                                    dtQtdCupons?.Dispose();
                                }

                                // Passes 0 as the id because no WSLinearArqs row is involved, and
                                // uses num_cfe as the document number.
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, EvneNex.Model.TipoProcessamento.XMLEfetivoRVCancelado,
                                                        Convert.ToInt32(procDados.filtros.loja), Convert.ToDateTime(rw["data"]), 
                                                        Convert.ToInt32(rw["caixa"]), Convert.ToInt32(rw["serie"]), Convert.ToInt64(rw["num_cfe"]), rw["cupom"].ToString(), 0);
                            }
                            catch (Exception ex)
                            {
                                logger.CriarLog("Erro ao processar registro de XML Efetivo RV Cancelado, csql: " + csql + " / " + ex.Message + " / " + ex.StackTrace);
                                // The logged csql is the duplicate-count query when the failure
                                // happened after that query was built.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]),
                                                0, rw["cupom"].ToString(), (int)EvneNex.Model.TipoProcessamento.XMLEfetivoRVCancelado, ex.Message);
                            }
                        }

                        dtVendas.Dispose();
                    }
                    else
                    {
                        // The empty day is logged and the loop moves on; the day query is included
                        // for tracing.
                        logger.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Dia: " + iDia.ToString() + " / Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com XML Cancelado RV efetivo na LogCFe localizado csql = " + csql);
                    }

                    // Aguarda o processamento para evitar incompatibilidade com algumas operações em outras sessões
                    if (iDia < procDados.MaxDias)
                        System.Threading.Thread.Sleep(500);
                }
            }
            catch (Exception ex)
            {
                // Rethrows after logging, so the days after the failing one are not scanned.
                logger.CriarLog("Erro no processamento de XML Efetivo RV Cancelado: " + ex.Message + " / " + ex.StackTrace);
                throw;
            }
        }
    }
}
