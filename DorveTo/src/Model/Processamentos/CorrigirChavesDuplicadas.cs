/*
 * Repairs records in one store's table that share an access key with another record. Executar
 * copies every row whose key occurs more than once into a temporary table. It then rewrites each
 * copied row's key from a source chosen by tipo_arq: the store's monthly log cfe table for type 1,
 * or the file name for types 2 and 3. Each rewrite is logged as a divergence with process code 8,
 * and the temporary table is dropped before each normal return.
 */
using System;
using System.Data;
using System.Threading;
using TaltaBex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public class CorrigirChavesDuplicadas
    {
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Returns false when no duplicated key is found; otherwise returns true after the loop,
        /// even if no row was changed. Exceptions are logged and rethrown.
        /// </summary>
        public bool Executar(ProcessamentoDados procDados)
        {
            string csql = "", chaveNFe = "";
            PainelNFCe painel = new PainelNFCe();
            ArquivoIni objIni = new ArquivoIni($"{clsGeralBM.RetornaDiretorioBaseINI()}velrivel.ini");
            ProcessamentosNFCe objProc = new ProcessamentosNFCe();
            string tempProcChave = "";

            using (var Log = new Logger("Processamento 8 - Corrigir Chaves Duplicadas", TipoLog.Processamento))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(Log);
                    tempProcChave = objProc.TabelaTemporaria("tempProcChave");
                    csql = "drop table if exists " + tempProcChave;
                    BaseModel.ExecutaQuery(csql);
                    Thread.Sleep(300);

                    // Holds only the columns needed to choose a replacement key and to fill the
                    // divergence record.
                    csql = "create table if not exists " + tempProcChave + "(";
                    csql += "id INT(10) NOT NULL,";
                    csql += "loja INT(3) NOT NULL DEFAULT '0',";
                    csql += "data DATE NULL DEFAULT NULL,";
                    csql += "caixa INT(4) NOT NULL DEFAULT '0',";
                    csql += "serie INT(3) NOT NULL DEFAULT '0',";
                    csql += "num_nfce INT(10) NOT NULL DEFAULT '0',";
                    csql += "rv INT(10) NOT NULL DEFAULT '0',";
                    csql += "chaveNFe VARCHAR(50) NOT NULL DEFAULT '',";
                    csql += "NomeArq VARCHAR(80) NOT NULL DEFAULT '',";
                    csql += "tipo_arq INT(2) NOT NULL DEFAULT '0')";
                    BaseModel.ExecutaQuery(csql);
                    Thread.Sleep(300);

                    // Lists the store's repeated keys, most repeated first. NULL keys are never
                    // listed because COUNT(chavenfe) skips them, while empty-string keys are
                    // counted like any other value.
                    csql = "SELECT chavenfe, COUNT(chavenfe) FROM " + procDados.TabelaWSLinearArqs + " ws ";
                    csql = csql + "where ws.loja = " + procDados.Loja;
                    // filtros must be set. Its text is appended after the store condition and must
                    // start with a connector such as AND.
                    if (!string.IsNullOrEmpty(procDados.filtros.csqlFiltroWS))
                    {
                        csql += procDados.filtros.csqlFiltroWS;
                    }
                    csql += " GROUP BY chavenfe HAVING COUNT(chavenfe) > 1 ORDER BY COUNT(chavenfe) desc";
                    DataTable dt = BaseModel.ExecutaQueryDT(csql);

                    if (dt == null || dt.Rows.Count <= 0)
                    {
                        Log.CriarLog($"Não foram encontrados registros, csql: {csql}", false, false, false);
                        csql = "drop table if exists " + tempProcChave;
                        BaseModel.ExecutaQuery(csql);
                        Log.CriarLog("Finalizado processamento 8 - Corrigir Chaves Duplicadas", false, false, false);
                        return false;
                    }

                    // Every row carrying a repeated key is copied, so a key shared by three rows
                    // yields three rows. The copy is limited by key and filter only, not by store.
                    foreach (DataRow dr in dt.Rows)
                    {
                        Thread.Sleep(300);
                        csql = "insert into " + tempProcChave + "(select id,loja,data,caixa,serie,num_nfce,rv,chavenfe,";
                        csql = csql + "NomeArq,tipo_arq from " + procDados.TabelaWSLinearArqs + " ws where chaveNFe = '";
                        csql = csql + dr["chaveNFe"].ToString() + "'";
                        if (procDados.filtros.csqlFiltroWS != "")
                        {
                            csql = csql + procDados.filtros.csqlFiltroWS;
                        }
                        csql = csql + ")";
                        BaseModel.ExecutaQuery(csql);
                    }

                    csql = "select * from " + tempProcChave + " t";
                    BaseModel.ExecutaQuery(csql);
                    // The rows to rewrite are read back from the temporary table; an empty result
                    // drops the table and returns false.
                    DataTable dtChaveDuplicada = BaseModel.ExecutaQueryDT(csql);
                    if (dtChaveDuplicada == null || dtChaveDuplicada.Rows.Count <= 0)
                    {
                        csql = "drop table if exists " + tempProcChave;
                        BaseModel.ExecutaQuery(csql);
                        Log.CriarLog("Finalizando processamento 8 - Corrigir Chaves Duplicadas", false, false, false);
                        return false;
                    }

                    foreach (DataRow row in dtChaveDuplicada.Rows)
                    {
                        // Type 1 rows take their key from the log cfe table. Other rows change
                        // only when tipo_arq is 2 or 3 and NomeArq is not empty, so any other type
                        // keeps its key.
                        if (Convert.ToInt16(row["tipo_arq"]) == 1)
                        {
                            // The table name uses the three-digit store, then datames as two-digit
                            // year and month, e.g. loja 7 with yy 23 and MM 07 gives
                            // log007cfe2307.
                            string tabela = "log" + row["loja"].ToString().PadLeft(3, '0') + "cfe" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM");
                            string condicao = "dt_doc = '" + Convert.ToDateTime(row["data"]).ToString("yyyy-MM-dd") + "' and num_cfe = " + Convert.ToInt64(row["num_nfce"]).ToString() + " and caixa = " + Convert.ToInt32(row["caixa"]) + " and serie = " + Convert.ToInt32(row["serie"]);
                            // When no chv_cfe matches the date, num_cfe, caixa and serie, the row
                            // keeps its key and no divergence is recorded.
                            chaveNFe = DBHelper.LerNome(tabela, condicao, "chv_cfe", "C", "", "", (IDbConnection)null);

                            if (!string.IsNullOrEmpty(chaveNFe))
                            {
                                csql = "update " + procDados.TabelaWSLinearArqs + " set chaveNFe = '" + chaveNFe + "' ";
                                csql = csql + "where id = " + Convert.ToDouble(row["id"]).ToString();
                                BaseModel.ExecutaQuery(csql);
                                // The divergence is recorded with status 1, process code 8, an
                                // empty message and id 0.
                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(row["loja"]), Convert.ToInt32(row["caixa"]), Convert.ToInt32(row["serie"]), Convert.ToDateTime(row["data"]), Convert.ToInt64(row["num_nfce"]), row["rv"].ToString(), 8, "", 0);
                            }
                        }
                        else
                        {
                            if (row["NomeArq"].ToString() != "")
                            {
                                if (Convert.ToInt16(row["tipo_arq"]) == 2 || Convert.ToInt16(row["tipo_arq"]) == 3)
                                {
                                    // The new key is the 44 characters after the first three of
                                    // NomeArq, e.g. the key inside "NFe<key>-ContOff.xml". A name
                                    // shorter than 47 characters throws, and the catch ends the
                                    // run.
                                    csql = "update " + procDados.TabelaWSLinearArqs + " set chaveNFe = '" + row["NomeArq"].ToString().Substring(3, 44) + "' ";
                                    csql = csql + "where id = " + Convert.ToDouble(row["id"]).ToString();
                                    BaseModel.ExecutaQuery(csql);
                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, Convert.ToInt32(row["loja"]), Convert.ToInt32(row["caixa"]), Convert.ToInt32(row["serie"]), Convert.ToDateTime(row["data"]), Convert.ToInt64(row["num_nfce"]), row["rv"].ToString(), 8, "", 0);
                                }
                            }
                        }
                        Thread.Sleep(300);
                    }

                    csql = "drop table if exists " + tempProcChave;
                    BaseModel.ExecutaQuery(csql);
                    return true;
                }
                catch (Exception ex)
                {
                    Log.CriarLog("Erro no processamento de Chaves Duplicadas: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                    throw;
                }
            }
        }
    }
}
