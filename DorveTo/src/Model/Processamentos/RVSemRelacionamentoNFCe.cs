/*
 * For each day number from MinDias to MaxDias in the month of procDados.datames, finds coupons of
 * type-3 registers that appear in the financial log but have no CFe log row with situation 00 or
 * 09. For each coupon it looks up the XML in the logs folder, copies each file found into a
 * TempProc subfolder, and passes the copy to MonitorNFCe.ProcessarXMLPendenteBDMysql. The outcome
 * is recorded through ManutencaoRegistros.InserirRegistroDivergencia with type 11. A missing XML
 * or a failure on one row is recorded as a divergence with its reason, and the loop moves on.
 * Errors outside the row loop are logged and rethrown.
 */
using TaltaBex;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Classe que realiza o processamento de RV Sem Relacionamento de NFCe
    /// </summary>
    public class RVSemRelacionamentoNFCe
    {
        /// <summary>
        /// Assigned at the start of each Executar call, so divergence records are written through
        /// that run's logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Método que realiza o processamento de RV Sem Relacionamento de NFCe
        /// </summary>
        /// <param name="procDados"></param>
        public void Executar(ProcessamentoDados procDados)
        {
            using (Logger _logger = new Logger($"Processamento 11 - RV Sem Relacionamento de NFCe", TipoLog.texto))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(_logger);

                    IEnumerable<DataRow> lstLogFinNFCe = new List<DataRow>();
                    var csql = "";
                    var ccMsgRetorno = "";
                    var nomeArq = "";

                    var painelNfce = new PainelNFCe();
                    int caixa;
                    double NumCfe;
                    dynamic objLogsNFCe = null;
                    // The XML lookup and the divergence records use this store, but the SQL join
                    // on cadecf below always uses procDados.Loja, even when a filter store is
                    // given.
                    int loja = procDados.filtros != null ? Convert.ToInt32(procDados.filtros.loja) : Convert.ToInt32(procDados.Loja);

                    // i is the day of the month, written with two digits into the date filter (i =
                    // 5 becomes "-05"); nothing checks that the day exists in that month.
                    for (int i = procDados.MinDias; i <= procDados.MaxDias; i++)
                    {
                        // The LEFT JOIN together with "lc.num_cfe is null" keeps only coupons with
                        // no matching CFe log row in situation 00 or 09. The inner join with
                        // cadecf limits results to type-3 registers of the store.
                        csql = "SELECT lf.data,lf.caixa,lf.cupom from " + procDados.NomeTabelaLogFin + " lf ";
                        csql += "LEFT JOIN " + procDados.NomeTabelaLogCfe + " lc on lf.caixa = lc.caixa ";
                        csql += "AND lf.data = lc.dt_doc AND lf.cupom = lc.rv and lc.cod_sit in (00,09) ";
                        csql += "inner join cadecf on cadecf.filial = " + procDados.Loja.ToString() + " and lf.caixa = cadecf.caixa ";
                        csql += "where lc.num_cfe is null and cadecf.tipo = 3 ";
                        // Both branches append the same date filter. The extra filter text is
                        // appended verbatim, so it must begin with its own connector such as AND.
                        if (procDados.filtros != null && !String.IsNullOrEmpty(procDados.filtros.csqlFiltroLogFinSemData))
                        {
                            csql += procDados.filtros.csqlFiltroLogFinSemData;
                            csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", i) + "'";
                        }
                        else
                        {
                            csql += " AND lf.data = '" + procDados.datames.ToString("yyyy-MM") + "-" + String.Format("{0:00}", i) + "'";
                        }
                        // Grouping collapses repeated log rows into one result per date, register
                        // and coupon.
                        csql += " AND lf.tipo = 3 GROUP BY DATA,caixa,cupom";

                        var rs = BaseModel.ExecutaQueryDT(csql);

                        if (rs != null && rs.Rows.Count > 0)
                        {
                            foreach (DataRow rw in rs.Rows)
                            {
                                //Localizar XML em LOGs Folder
                                try
                                {
                                    // loja comes from procDados.filtros.loja, or from procDados.Loja
                                    // when filtros is null.
                                    objLogsNFCe = EvneNex.Util.LocalizarXMLLOGs(loja, Convert.ToDateTime(rw["data"]), Convert.ToInt32(rw["caixa"]), Convert.ToInt64(rw["cupom"]), 0);

                                    // objLogsNFCe is dynamic, so its Count and the FileInfo
                                    // enumeration below are resolved at run time.
                                    if (objLogsNFCe != null && objLogsNFCe.Count > 0)
                                    {
                                        foreach (FileInfo fileToDelete in objLogsNFCe)
                                        {
                                            string cdiretorioTemp = fileToDelete.DirectoryName + @"\TempProc";

                                            // The register is taken from characters 25–27 and the
                                            // number from characters 28–36 of the file's path
                                            // string. A failed TryParse leaves 0, and a path that
                                            // is too short throws into the row catch.
                                            int.TryParse(fileToDelete.ToString().Substring(25, 3), out caixa);
                                            double.TryParse(fileToDelete.ToString().Substring(28, 9), out NumCfe);

                                            if (!Directory.Exists(cdiretorioTemp))
                                                Directory.CreateDirectory(cdiretorioTemp);

                                            nomeArq = fileToDelete.Name;

                                            if (fileToDelete.Extension == ".xml")
                                            {
                                                // lenInc works out to the index of the first '.', so
                                                // "ABC.xml" with register 7 becomes "ABC.xml.007".
                                                int lenInc = (nomeArq.Length - (nomeArq.Length - nomeArq.IndexOf(".")));
                                                nomeArq = nomeArq.Substring(0, lenInc) + ".xml." + Convert.ToInt32(rw["caixa"]).ToString("000");
                                            }

                                            // CopyTo does not overwrite here, so a copy that
                                            // already exists throws and the row is recorded as a
                                            // divergence in the catch.
                                            fileToDelete.CopyTo(cdiretorioTemp + "\\" + nomeArq);
                                            // ccMsgRetorno is filled by reference and carries the
                                            // reason into the failure record below.
                                            if (MonitorNFCe.ProcessarXMLPendenteBDMysql(new FileInfo(cdiretorioTemp + "\\" + nomeArq), loja, ref ccMsgRetorno))
                                            {
                                                // Status 1 marks success; the register and number
                                                // parsed from the file name are stored alongside the
                                                // row's register and coupon.
                                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, loja, Convert.ToInt32(rw["caixa"]), caixa, Convert.ToDateTime(rw["data"]), NumCfe, rw["cupom"].ToString(), 11, "");
                                            }
                                            else
                                            {
                                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, loja, Convert.ToInt32(rw["caixa"]), caixa, Convert.ToDateTime(rw["data"]), NumCfe, rw["cupom"].ToString(), 11, ccMsgRetorno);
                                            }

                                            // The whole TempProc folder is removed after each
                                            // file, so the next file starts with an empty folder.
                                            if (Directory.Exists(cdiretorioTemp))
                                                Directory.Delete(cdiretorioTemp, true);
                                        }
                                    }
                                    else
                                    {
                                        string rv;
                                        // An empty PASTALOGS setting tells apart a missing logs
                                        // folder from an XML that simply isn't there.
                                        if (EvneNex.Util.EncontraCaminhoIniSUP(procDados.Loja, "PASTALOGS") == "")
                                            rv = $"Não foi possível Localizar a pasta de logs do SGSupervisor, verifique se está em execução no Servidor";
                                        else
                                            rv = $"Não foi possível Localizar o XML na pasta LOGs";

                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, loja, Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]), 0, rw["cupom"].ToString(), 11, rv);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // A failure on one row is logged with its query and recorded
                                    // as a divergence, and the remaining rows still run.
                                    _logger.CriarLog($"Erro ao processar registro de RV Sem Relacionamento de NFCe, csql: {csql} / {ex.Message} / {ex.StackTrace}", false, false);
                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, loja, Convert.ToInt32(rw["caixa"]), 0, Convert.ToDateTime(rw["data"]), 0, rw["cupom"].ToString(), 11, ex.Message);
                                    continue;
                                }
                            }
                            rs.Dispose();
                        }
                        else
                            _logger.CriarLog($"Loja: {procDados.Loja.ToString()}/ Dia: {i.ToString()} / Mês: {procDados.datames.ToString("MM/yyyy")} Nenhum registro com RV Sem Relacionamento de NFCe localizado csql = {csql}", false, false);

                        // Pauses between days, but not after the last one.
                        if (i < procDados.MaxDias)
                            System.Threading.Thread.Sleep(500);

                    }

                }
                catch (Exception ex)
                {
                    // Errors outside the per-row handling are logged and then passed to the
                    // caller.
                    _logger.CriarLog($"Erro no processamento de RV sem Relacionamento de NFCe: {ex.Message} / {ex.StackTrace}", false);
                    throw;
                }
            }

        }


    }
}
