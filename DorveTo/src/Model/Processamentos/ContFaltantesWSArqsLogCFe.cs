/*
 * Creates a contingency record for each NFC-e sale that has exactly one file of tipo_arq 2 or 3,
 * deriving the new access key from the existing one. Executar first builds a temporary table from
 * the month's wslinear{MM}{yy}_arqs table, then keeps the keys that occur once in it. For each key
 * it inserts or updates a record through CydeRoArqs, rebuilds that record's XML with
 * MonitorNFCe.RecriarXML and logs the outcome through ManutencaoRegistros. The temporary table is
 * dropped at the start of a run and again after the loop.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading;
using CydeRo.Entities;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public class ContFaltantesWSArqsLogCFe
    {
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Returns false when no candidate row is found and true after the loop; an exception
        /// outside the per-record try is logged with its stack trace and rethrown.
        /// </summary>
        public bool Executar(ProcessamentoDados procDados)
        {
            string csql = "", csqlIns = "", xmlPath = "", xmlPathCopia = "";
            PainelNFCe painel = new PainelNFCe();
            List<Empresa> lisEmpresas = new List<Empresa>();
            Empresa objEmpresa = new Empresa();
            int cStat = 0;
            string chaveNFe = "";
            long strNumero = 0;
            string xMotivo = "";
            ArquivoIni objIni = new ArquivoIni($"{clsGeralBM.RetornaDiretorioBaseINI()}velrivel.ini");

            TaltaBex.ProcessamentosNFCe objProc = new TaltaBex.ProcessamentosNFCe();

            using (var Log = new Logger("Processamento 1 - Contingencias Faltantes WSArqsLogCFe", TipoLog.Processamento))
            {
                try
                {
                    _manutencaoRegistros = new ManutencaoRegistros(Log);
                    // The name returned for the "tempcont" base is reused for the create, the
                    // select and both drops.
                    string tempcont = objProc.TabelaTemporaria("tempcont");
                    csql = "drop table if exists " + tempcont;
                    BaseModel.ExecutaQuery(csql);
                    Thread.Sleep(300);

                    // Groups by data, caixa, serie and rv and keeps groups with one row and one
                    // non-null key, since COUNT(chavenfe) skips NULLs; with a single row per
                    // group, the other columns come from that row.
                    csql = "create table " + tempcont + "(SELECT ws.id, ws.data, ws.caixa, ws.serie, ws.num_nfce, ws.rv, ws.tipo_arq as tipo, COUNT(ws.rv) AS qt, COUNT(ws.chavenfe) as qtChave,ws.datamov, ws.hora, ws.chaveNFe, ws.cpfcnpj, ws.vlrnfce ";
                    // The month table name is built from datames as month then two-digit year,
                    // e.g. MM 07 and yy 23 give wslinear0723_arqs.
                    csql = csql + "FROM wslinear" + procDados.datames.ToString("MM") + procDados.datames.ToString("yy") + "_arqs ws ";
                    csql = csql + "INNER JOIN cadecf on cadecf.filial = " + procDados.Loja.ToString() + " AND cadecf.caixa = ws.caixa ";
                    // rv is zero-padded to six digits to match cupom (rv 42 matches 000042); rows
                    // cancelled with tipocancel 2 are excluded, while uncancelled rows and other
                    // cancel types stay.
                    csql += "LEFT JOIN logcancel lcan on lcan.cupom = lpad(ws.rv,6,0) and lcan.caixa = ws.caixa and lcan.data = ws.data AND lcan.empresa = ws.loja ";
                    csql = csql + "WHERE cadecf.tipo = 3 and ws.loja = " + procDados.Loja.ToString() + " AND ws.tipo_arq IN(2,3) and (lcan.tipocancel IS NULL OR lcan.tipocancel <> 2) ";
                    // The filter text is appended as-is after the WHERE conditions, so it must
                    // start with a connector such as AND, and filtros must not be null.
                    if (procDados.filtros.csqlFiltroWS != "")
                    {
                        csql = csql + procDados.filtros.csqlFiltroWS;
                    }
                    csql = csql + " GROUP BY ws.DATA,ws.caixa,ws.serie, ws.rv ";
                    csql = csql + "HAVING qt = 1 and qtChave = 1)";
                    BaseModel.ExecutaQuery(csql);

                    //consulta Contingencias faltantes na wslinear de acordo com a regra acima... pegar o chaveNFce, alterar os campor serie e numero da chave e gerar um novo xml com status Contingente reconhecido
                    csql = "select *, count(chavenfe) as qtChave from " + tempcont;
                    csql += " GROUP BY chavenfe ";
                    csql += "HAVING qtChave = 1";
                    DataTable dtWSLinear = BaseModel.ExecutaQueryDT(csql);

                    if (dtWSLinear == null || dtWSLinear.Rows.Count <= 0)
                    {
                        Log.CriarLog($"Não foram encontrados registros, csql: {csql}", false, false, false);
                        return false;
                    }

                    foreach (DataRow dr in dtWSLinear.Rows)
                    {
                        // cStat and csqlIns are later written to WsCstat and WsxMotivo, so every
                        // record gets 0 and an empty string there. Rows with an empty key are
                        // skipped without a log entry.
                        chaveNFe = ""; strNumero = 0; csqlIns = ""; cStat = 0;
                        chaveNFe = dr["chaveNFe"].ToString();
                        if (!string.IsNullOrEmpty(chaveNFe))
                        {
                            // The nine characters at index 25 are read as the number and
                            // incremented. A key shorter than 34 characters, or a non-numeric
                            // slice, throws here, outside the per-record try, and ends the whole
                            // run through the outer catch.
                            strNumero = Convert.ToInt64(chaveNFe.Substring(25, 9));
                            strNumero = strNumero + 1;
                            // The number is written back as nine zero-padded digits, e.g.
                            // 000001234 becomes 000001235. A number of 999999999 would become ten
                            // digits and shift every later slice.
                            chaveNFe = chaveNFe.Substring(0, 25) + string.Format("{0:D9}", strNumero) + chaveNFe.Substring(34);
                            // Keeps the first 34 characters, sets index 34 to "9" and keeps
                            // indexes 35 to 42, discarding the old last character; Calcula_DV then
                            // appends a new 44th digit computed over these 43.
                            chaveNFe = chaveNFe.Substring(0, 34) + "9" + chaveNFe.Substring(35, 8);
                            chaveNFe = chaveNFe + Util.Calcula_DV(chaveNFe).ToString();

                            DateTime data = Convert.ToDateTime(dr["data"]);
                            using (IDbConnection dbcon = DBHelper.ConexaoBD(BancoConexao.LinearDados))
                            {
                                // The connection lives for one record only and is disposed at the
                                // end of each iteration.
                                CydeRoArqs objWs = new CydeRoArqs(data, dbcon);
                                wsLinear_arqs objMetodos = new wsLinear_arqs();

                                // A null or empty datamov falls back to the record's Data.
                                if (string.IsNullOrEmpty(dr["datamov"].ToString()))
                                {
                                    objWs.Datamov = objWs.Data;
                                }
                                else
                                {
                                    objWs.Datamov = Convert.ToDateTime(dr["datamov"]);
                                }
                                objWs.Hora = Convert.ToDateTime(dr["hora"]).ToString("HH:mm");
                                objWs.Caixa = Convert.ToInt32(dr["caixa"]);
                                objWs.Loja = Convert.ToInt32(procDados.Loja);
                                objWs.Cpfcnpj = dr["cpfcnpj"].ToString();
                                objWs.ChaveNFe = chaveNFe;
                                // The Id is looked up by the derived key in
                                // procDados.TabelaWSLinearArqs; it is passed on to RecriarXML and
                                // to every divergence record.
                                objWs.Id = objMetodos.RetoronaIDporChave(chaveNFe, procDados.TabelaWSLinearArqs);
                                objWs.Tipo_Arq = 2; //Contingencia
                                objWs.NomeArq = "NFe" + chaveNFe + "-ContOff.xml";
                                objWs.StatusGED = 9; //Desconhecido
                                objWs.Rv = Convert.ToInt32(dr["rv"]);
                                // The new record's number is one above the number in the source
                                // key, while rv and serie are copied from the source row.
                                objWs.Num_Nfce = Convert.ToInt32(strNumero);
                                objWs.Serie = Convert.ToInt32(dr["serie"]);
                                objWs.WsCstat = cStat;
                                objWs.WsxMotivo = csqlIns;
                                objWs.Check_Rx = 1;
                                objWs.VlrNFCe = Convert.ToDecimal(dr["vlrNFCe"].ToString());

                                Log.CriarLog($"Registro Contingencia Faltante WSArqsLogCFe Loja {objWs.Loja} Data {objWs.Data}, caixa = {objWs.Caixa} serie = {objWs.Serie} num_nfce = {objWs.Num_Nfce}", false, false, false);
                                // Insert and XML failures are caught per record and logged as a
                                // divergence with status 0, so the loop continues with the next
                                // key.
                                try
                                {
                                    objWs.InserirOuAtualizarDiferencas();
                                    Thread.Sleep(500);

                                    //criar o XML do registro
                                    xmlPath = Util.GetPathPastaCONT();
                                    // Output goes to a per-store subfolder, e.g. loja 7 gives
                                    // LJ007, which is created when missing.
                                    xmlPath = string.Format(xmlPath + "\\LJ{0}", string.Format("{0:000}", objWs.Loja));
                                    if (!Directory.Exists(xmlPath))
                                    {
                                        Directory.CreateDirectory(xmlPath);
                                    }
                                    // The caixa becomes a three-digit extension after ".xml", e.g.
                                    // caixa 5 gives ".005".
                                    xmlPathCopia = @"NFe" + objWs.ChaveNFe + @"-ContOff.xml." + Convert.ToInt32(dr["caixa"]).ToString("000");
                                    xmlPath = xmlPath + "\\" + xmlPathCopia;

                                    //Recriar o XML RECUPERAR_CONTINGENCIA e gravar na pasta correta...
                                    if (MonitorNFCe.RecriarXML(Convert.ToInt32(dr["caixa"]), objWs.Loja, Convert.ToInt32(dr["serie"]), objWs.Num_Nfce, objWs.ChaveNFe, "4.00", objWs.Tipo_Arq, ref xMotivo, Convert.ToInt64(dr["rv"]), Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd"), "", objWs.Id, ref xmlPath))
                                    {
                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, objWs.Loja, objWs.Caixa, objWs.Serie, Convert.ToDateTime(objWs.Data), objWs.Num_Nfce, objWs.Rv.ToString(), 1, "", objWs.Id);
                                    }
                                    else
                                    {
                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, objWs.Loja, objWs.Caixa, objWs.Serie, Convert.ToDateTime(objWs.Data), objWs.Num_Nfce, objWs.Rv.ToString(), 1, "Contingencia inserida na WSArqs, porém não foi possível transmiti-la automaticamente e inserir na LogCFe, verifique.", objWs.Id);
                                    }
                                }
                                catch (Exception)
                                {
                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, objWs.Loja, objWs.Caixa, objWs.Serie, Convert.ToDateTime(objWs.Data), objWs.Num_Nfce, objWs.Rv.ToString(), 1, "Não conseguiu gravar na WSLinearArqs", objWs.Id);
                                }
                                dtWSLinear.Dispose();
                            }
                        }
                    }
                    csql = "drop table if exists " + tempcont;
                    BaseModel.ExecutaQuery(csql);
                    return true;
                }
                catch (Exception ex)
                {
                    Log.CriarLog("Erro no processamento de Processar Contingencias Faltantes WSArqsLogCFe: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                    throw;
                }
            }
        }
    }
}
