/*
 * For each day from MinDias to MaxDias in the month of procDados.datames, finds the store's WS
 * file records whose status_arq disagrees with the situation of the matching LogCFe document, or
 * that have no matching document. A subquery turns each LogCFe cod_sit into a status code, and a
 * left join ties it to the WS row on date, caixa, serie and number. Rows the query flags go to
 * ManutencaoRegistros either as missing documents or as status divergences. Days are processed one
 * after another with a half-second pause between them, all under one Logger.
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
    public class DivergenciaStatusWSLogCFe
    {
        /// <summary>
        /// Recreated in every Executar call with that run's Logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Returns true once every day has been processed. Any exception is logged and rethrown, so
        /// the method never returns false.
        /// </summary>
        public Boolean Executar(ProcessamentoDados procDados)
        {
            using (Logger logRetorno = new Logger("Processamento 6 - Divergencia Status WSArqs x LogCFe e 3 - Registros Faltantes LogCFe", TipoLog.Processamento))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(logRetorno);

                    string csql = "";
                    DataTable dtbResultado = null;

                    // i is a day of the month. With i = 5, "{i:00}" pads it to "05", and the date
                    // literal becomes datames's year and month followed by "-05".
                    for (int i = procDados.MinDias; i <= procDados.MaxDias; i++)
                    {
                        csql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod, ";
                        // coalesce gives a WS row with no LogCFe match the codsit 99, the same
                        // value the CASE assigns to an unmapped cod_sit, so the loop treats both
                        // cases alike.
                        csql += "coalesce(sub_codsit.codsit, 99) AS codsit ";
                        csql += "FROM " + procDados.TabelaWSLinearArqs + " ws ";

                        csql += "LEFT JOIN( ";
                        // Translates cod_sit into the numbering of ws.status_arq so the two can be
                        // compared directly: '00' to '1', '02' to '2', '04' to '10', '05' to '4',
                        // '09' to '9', and anything else to '99'.
                        csql += "SELECT CASE ";
                        csql += "WHEN lc.cod_sit = '00' THEN '1' ";
                        csql += "WHEN lc.cod_sit = '02' THEN '2' ";
                        csql += "WHEN lc.cod_sit = '04' THEN '10' ";
                        csql += "WHEN lc.cod_sit = '05' THEN '4' ";
                        csql += "WHEN lc.cod_sit = '09' THEN '9' ";
                        csql += "ELSE '99' ";
                        csql += "END AS codsit, lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe ";
                        csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                        // The subquery only considers caixas registered in cadecf with tipo = 3
                        // for procDados.Loja.
                        csql += "inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lc.caixa = cadecf.caixa ";
                        csql += "WHERE cadecf.tipo = 3";
                        // Both branches add the same date condition. The only difference is
                        // whether the caller's filter comes first, and that filter must start with
                        // its own separator, such as " AND".
                        if (procDados != null && procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogCFeSemData))
                        {
                            csql += procDados.filtros.csqlFiltroLogCFeSemData;
                            csql += " AND lc.dt_doc = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        else
                        {
                            csql += " AND lc.dt_doc = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        csql += ") sub_codsit ";
                        // A left join keeps WS rows even when no LogCFe row matches their date,
                        // caixa, serie and number.
                        csql += "ON sub_codsit.dt_doc = ws.data AND sub_codsit.caixa = ws.caixa AND ";
                        csql += "sub_codsit.serie = ws.serie AND sub_codsit.num_cfe = ws.num_nfce ";
                        csql += "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";

                        csql += "WHERE ws.loja = '" + procDados.Loja.ToString() + "' ";
                        // Only WS rows with tipo_arq 1, 2 or 3, a status_arq other than 3, and a
                        // cadecf tipo 3 entry for the same store and caixa are checked.
                        csql += "AND ws.tipo_arq in ('1','2','3') AND ws.status_arq <> '3' and cadecf.tipo = 3";
                        if (procDados != null && procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroWSSemData))
                        {
                            csql += procDados.filtros.csqlFiltroWSSemData;
                            csql += " AND ws.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        else
                        {
                            csql += " AND ws.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        // "codsit IS NULL" is tested on the joined column, not on the coalesced
                        // output. It catches WS rows with no LogCFe match, which the <> comparison
                        // alone would drop because comparing with NULL is never true.
                        csql += " AND ((ws.status_arq <> sub_codsit.codsit) OR (sub_codsit.codsit IS NULL))";

                        // The complete SQL for the day is logged before it runs.
                        logRetorno.CriarLog("Iniciando Processamento de DivergenciaStatusWSLogCFe csql = " + csql, inLogInterno: false);

                        dtbResultado = BaseModel.ExecutaQueryDT(csql);

                        if (dtbResultado != null && dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                //Verifica se consumo indevido, nao processa se consumo indevido
                                if (clsGeralBM.Validar_CodRejeicaoConsumoIndevido(Convert.ToInt32(dr["wscstat"])))
                                {
                                    // A row whose wscstat is flagged by
                                    // Validar_CodRejeicaoConsumoIndevido is only logged. Despite
                                    // the wording of the message, the loop goes on to the next row
                                    // and the run continues.
                                    Util.CriarLog("Consumo indevido = true para cstat " + dr["wscstat"]?.ToString() + " - Cancelando Processamento", "DivergenciaStatusWSLog", "Executar");
                                }
                                else if (string.IsNullOrEmpty(dr["codsit"].ToString()) || dr["codsit"].ToString() == "99")
                                {
                                    // A codsit of 99, or an empty one, means no usable LogCFe
                                    // situation, so the WS record is handled as a missing
                                    // document. The WS id from the row is passed as the last
                                    // argument.
                                    _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.RegistrosFaltantesLogCfe, Convert.ToInt32(procDados.Loja),
                                                                                      Convert.ToDateTime(dr["data"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                      Convert.ToInt64(dr["num_nfce"]), dr["rv"].ToString(), Convert.ToDouble(dr["id"]));
                                }
                                else
                                {
                                    // The document exists but its status differs, so it is handled
                                    // as a status divergence.
                                    _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.DivergenciaStatusNFCe, Convert.ToInt32(procDados.Loja),
                                                                                      Convert.ToDateTime(dr["data"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                      Convert.ToInt64(dr["num_nfce"]), dr["rv"].ToString(), Convert.ToDouble(dr["id"]));
                                }
                            }

                            dtbResultado.Dispose();
                        }
                        else
                        {
                            // A day with no divergences is logged together with the SQL that found
                            // nothing.
                            logRetorno.CriarLog("Loja: " + procDados.Loja.ToString()
                                     + " / Data: " + $"{i:00}" + "/" + procDados.datames.ToString("MM/yyyy")
                                     + " Nenhum registro com divergencia localizado csql = " + csql, inLogInterno: false);
                        }

                        if (i < procDados.MaxDias)
                        {
                            // Pauses 500 ms between days, but not after the last day.
                            System.Threading.Thread.Sleep(1000 / 2);
                        }
                    }


                    return true;
                }
                catch (Exception erro)
                {
                    logRetorno.CriarLog("Falha ao processar Divergência Status WS com LogCFe: " + erro.Message + " / " + erro.StackTrace, inLogInterno: false);

                    throw;
                }
            }
        }


    }
}
