/*
 * For each day from MinDias to MaxDias in the month of procDados.datames, lists the store's WS
 * file records that have no LogCFe document with the same caixa, serie and number dated on the WS
 * date or the day before. Each such record goes to
 * ManutencaoRegistros.ProcessarDivergenciaWSLogCFe as a missing LogCFe record. Days run one after
 * another with a half-second pause between them. Messages are written through Util.CriarLog, while
 * the run's Logger is only handed to ManutencaoRegistros.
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
    public class RegFaltantesLogCFe
    {
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Any exception is logged and rethrown, and the using block then disposes the logger.
        /// </summary>
        public void Executar(ProcessamentoDados procDados)
        {
            string csql = "";
            using (Logger logRetorno = new Logger("Processamento 13 - Corrigir Data Incorreta", TipoLog.Processamento))
            {
                _manutencaoRegistros = new ManutencaoRegistros(logRetorno);

                try
                {
                    int i;

                    DataTable dtbResultado = null;

                    for (i = procDados.MinDias; i <= procDados.MaxDias; i++)
                    {
                        csql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                        csql += "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";

                        // Only WS rows for procDados.Loja whose caixa has a cadecf tipo 3 entry
                        // for that store are considered, and only those with tipo_arq 1 to 3 and a
                        // status_arq other than 3.
                        csql += "where ws.loja = " + procDados.Loja.ToString() + " and cadecf.tipo = 3 ";
                        csql += "and ws.tipo_arq in (1,2,3) and ws.status_arq <> 3";
                        // The optional filter is appended directly, so it must start with its own
                        // separator, such as " and". Both branches add the same day condition.
                        if (procDados != null && procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroWSSemData))
                        {
                            csql += procDados.filtros.csqlFiltroWSSemData;
                            csql += " and ws.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        else
                        {
                            csql += " and ws.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + $"{i:00}" + "'";
                        }
                        // The NOT IN subquery is correlated to each WS row and accepts a LogCFe
                        // date of either the WS date or the day before. A WS row dated day 10
                        // counts as present if the document is logged on day 9 or day 10, and it
                        // is reported only when neither exists.
                        csql += " and ws.num_nfce NOT IN(SELECT lc.num_cfe FROM " + procDados.NomeTabelaLogCfe + " lc ";
                        csql += "WHERE lc.dt_doc between DATE_SUB(ws.data,INTERVAL 1 DAY) and ws.data AND lc.caixa = ws.caixa AND lc.serie = ws.serie AND ";
                        csql += "lc.num_cfe = ws.num_nfce)";

                        dtbResultado = BaseModel.ExecutaQueryDT(csql);
                        if (dtbResultado != null && dtbResultado.Rows.Count > 0)
                        {
                            foreach (DataRow dr in dtbResultado.Rows)
                            {
                                // Every row found here is a missing document, and the WS id from
                                // the row is passed as the last argument.
                                _manutencaoRegistros.ProcessarDivergenciaWSLogCFe(procDados, TipoProcessamento.RegistrosFaltantesLogCfe, Convert.ToInt32(procDados.Loja),
                                                                                  Convert.ToDateTime(dr["data"]), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]),
                                                                                  Convert.ToInt64(dr["num_nfce"]), dr["rv"].ToString(), Convert.ToDouble(dr["id"]));
                            }

                            dtbResultado.Dispose();
                        }
                        else
                        {
                            // A day with nothing missing is logged with its SQL.
                            Util.CriarLog("Loja: " + procDados.Loja.ToString()
                                          + " / Data: " + $"{i:00}" + "/" + procDados.datames.ToString("MM/yyyy")
                                          + " Nenhum registro com divergencia localizado csql = " + csql, "ManutencaoRegistros", "RegFaltantesLogCFe");
                        }

                        if (i < procDados.MaxDias)
                        {
                            // Pauses 500 ms between days, but not after the last day.
                            System.Threading.Thread.Sleep(1000 / 2);
                        }
                    }
                }
                catch (Exception erro)
                {
                    // The failure is logged through Util.CriarLog, and "throw" passes the original
                    // exception on to the caller.
                    Util.CriarLog("Falha ao processar Registros Faltantes LogCFe: " + erro.Message + " / " + erro.StackTrace, "ManutencaoRegistros", "RegFaltantesLogCFe");

                    throw;
                }
            }
        }
    }
}
