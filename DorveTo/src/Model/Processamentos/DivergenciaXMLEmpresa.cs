/*
 * Removes LogCFe documents whose caixa is registered with tipo 3 in cadecf but not under the
 * current store's filial, together with their trib and pis lines. Each outcome is recorded through
 * ManutencaoRegistros.InserirRegistroDivergencia. One query lists the affected documents, and each
 * document is then deleted inside its own try block, so a failure on one does not stop the others.
 * Success is recorded with status 1; failure is recorded with status 0 and the error message.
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
    public class DivergenciaXMLEmpresa
    {
        /// <summary>
        /// Created fresh in each Executar call with that run's Logger, before the outer try block.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;
        /// <summary>
        /// Per-document errors are absorbed and recorded. An error in the listing query, or while
        /// recording a failure, is logged and rethrown.
        /// </summary>
        public void Executar(ProcessamentoDados procDados)
        {
            using (Logger logRetorno = new Logger("Processamento 10 - Divergencia XML Empresa", TipoLog.Processamento))
            {
                _manutencaoRegistros = new ManutencaoRegistros(logRetorno);

                //Verifica se registros com caixa da empresa errada, processa caso encontre
                try
                {
                    string csql = "";

                    // The inner join with cadecf can match a caixa once for each cadecf row, so
                    // distinct leaves one row per document.
                    csql = "select distinct lc.caixa, lc.num_cfe, lc.dt_doc, lc.serie, lc.rv from " + procDados.NomeTabelaLogCfe + " lc ";
                    csql += "inner join cadecf on lc.caixa = cadecf.caixa ";
                    csql += "where ";
                    // The date range applies only when dataInicio is non-empty. In that case
                    // dataFinal is the upper bound, and both ends are inclusive. Without it, every
                    // date in the table is scanned.
                    if (procDados != null && procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.dataInicio))
                    {
                        csql += "lc.dt_doc >= '" + procDados.filtros.dataInicio + "' and lc.dt_doc <= '" + procDados.filtros.dataFinal + "' AND ";
                    }
                    // The NOT IN subquery is correlated on lc.caixa and is empty exactly when no
                    // cadecf row ties that caixa to procDados.Loja, which is what selects the
                    // document.
                    csql += "cadecf.tipo = 3 and lc.caixa not in(select c.caixa from cadecf c where c.caixa = lc.caixa and c.filial = " + procDados.Loja.ToString() + ")";


                    DataTable dtbResultado = BaseModel.ExecutaQueryDT(csql);
                    if (dtbResultado != null && dtbResultado.Rows.Count > 0)
                    {
                        foreach (DataRow dr in dtbResultado.Rows)
                        {
                            try
                            {
                                // The deletes run in the order trib, pis, then the main table. An
                                // exception in any one of them skips the rest for that document,
                                // so the main row remains if a trib or pis delete fails. dt_doc is
                                // written as a yyyy-MM-dd literal.
                                csql = "delete from " + procDados.NomeTabelaLogCfe + "trib where caixa = " + Convert.ToInt32(dr["caixa"]).ToString() + " ";
                                csql += "and num_cfe = " + Convert.ToDouble(dr["num_cfe"]).ToString() + " and dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' ";
                                csql += "and serie = " + Convert.ToInt32(dr["serie"]).ToString();
                                BaseModel.ExecutaQuery(csql);

                                csql = "delete from " + procDados.NomeTabelaLogCfe + "pis where caixa = " + Convert.ToInt32(dr["caixa"]).ToString() + " ";
                                csql += "and num_cfe = " + Convert.ToDouble(dr["num_cfe"]).ToString() + " and dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' ";
                                csql += "and serie = " + Convert.ToInt32(dr["serie"]).ToString();
                                BaseModel.ExecutaQuery(csql);

                                csql = "delete from " + procDados.NomeTabelaLogCfe + " where caixa = " + Convert.ToInt32(dr["caixa"]).ToString() + " ";
                                csql += "and num_cfe = " + Convert.ToDouble(dr["num_cfe"]).ToString() + " and dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' ";
                                csql += "and serie = " + Convert.ToInt32(dr["serie"]).ToString();
                                BaseModel.ExecutaQuery(csql);

                                // Status 1 records a completed removal under
                                // TipoProcessamento.DivergenciaXMLEmpresa, with an empty message.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["dt_doc"])
                                                                                        , Convert.ToDouble(dr["num_cfe"]), dr["rv"].ToString(), (Int32)TipoProcessamento.DivergenciaXMLEmpresa, "");
                            }
                            catch (System.Exception erro)
                            {
                                // The logged csql is the statement that was being built or run
                                // when the error occurred.
                                logRetorno.CriarLog("Erro ao remover registro de Divergência XML Empresa, csql: " + csql + " / " + erro.Message + " / " + erro.StackTrace, inLogInterno: false);

                                // Status 0 with erro.Message records the failed document, and the
                                // loop moves on to the next one.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, Convert.ToInt32(procDados.filtros.loja), Convert.ToInt32(dr["caixa"]), Convert.ToInt32(dr["serie"]), Convert.ToDateTime(dr["dt_doc"])
                                                                                        , Convert.ToDouble(dr["num_cfe"]), dr["rv"].ToString(), (Int32)TipoProcessamento.DivergenciaXMLEmpresa, erro.Message);
                            }
                        }

                        dtbResultado.Dispose();
                    }
                    else
                    {
                        // When nothing is found, the store, the month and the query are logged.
                        logRetorno.CriarLog("Loja: " + procDados.Loja.ToString() + "/ Mês: " + procDados.datames.ToString("MM/yyyy") + " Nenhum registro com divergencia de XML processado na empresa errada localizado csql = " + csql, inLogInterno: false);
                    }
                }
                catch (Exception erro)
                {
                    // Reached when the listing query fails, or when recording a failure in the
                    // inner catch throws.
                    logRetorno.CriarLog("Erro no processamento de Divergência XML Empresa: " + erro.Message + " / " + erro.StackTrace, inLogInterno: false);

                    throw;
                }
            }
        }
    }
}
