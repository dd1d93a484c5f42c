/*
 * Finds sales documents that appear in the monthly CF-e log table but have no matching row in the
 * monthly WSArqs table, and creates the missing WSArqs records. Executar walks each day of the
 * configured range, queries the unmatched log rows, and maps each row's situation code to a file
 * status, SEFAZ-style cStat and reason text. It builds a CydeRoArqs record and, for authorized or
 * cancelled documents, rebuilds and stores the XML. It inserts the record only when its key is
 * absent from the record's table, then transmits or consults it. Every outcome is written through
 * ManutencaoRegistros as a divergence entry.
 */
using TaltaBex;
using System;
using CydeRo.Entities;
using System.Linq;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using System.Collections.Generic;
using EvneNex.Entities.Vendas;
using System.IO;
using System.Xml;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Holds only the divergence helper. All work happens inside one Executar call, which uses one
    /// WSLinear connection and one logger.
    /// </summary>
    public class RegFaltantesWSArqs
    {
        /// <summary>
        /// Created anew at the start of each Executar with that run's logger, so divergence entries
        /// are logged under the same processing log.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Returns true once every day in procDados.MinDias..MaxDias is processed. Any exception
        /// that escapes the per-record try blocks is logged and rethrown, so callers see a throw
        /// rather than false.
        /// </summary>
        public bool Executar(ProcessamentoDados procDados)
        {
            // regDB_cod_sit, regDB_motivo and cStat are method-level and are reset for every row
            // in the loop, so no value leaks from one record to the next.
            string csql = "", regDB_cod_sit = "09", regDB_motivo = "";
            string strMensagemRetorno = "", strCaminhoRetornoEnvio = "", nomeArqConting = "", strPastaContingencia = "";
            int cStat = 0;

            // Both objects are passed by ref to WsConsultarChaveNFCe on every non-contingency
            // record, so whatever that call stores in them is reused by later records in the same
            // run.
            object oConexaoNFCe = null;
            object oProtocoloEnvioNFCe = null;
            EvneNex.DB.ArquivoIni iniDados = new EvneNex.DB.ArquivoIni(string.Format("{0}velrivel.ini", EvneNex.Model.clsGeralBM.RetornaDiretorioBaseINI()));
            // A single panel instance serves all key consultations in the run. The XML rebuild
            // further down creates its own PainelNFCe each time.
            PainelNFCe FrmMonitor = new PainelNFCe();

            using (Logger log = new Logger("Iniciando Processamento 2 - Registros Faltantes WSArqs", TipoLog.PROCESSAMENTO_ARQUIVOS))
            {
                // This connection is shared by the per-day query, the CydeRoArqs constructor and
                // the record inserts. The duplicate check below does not receive it.
                using (System.Data.IDbConnection connWSLinear = DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.WSLinear))
                {
                        try
                        {
                        _manutencaoRegistros = new ManutencaoRegistros(log);

                            int Status_Arq = 0;

                            // The bounds are inclusive day numbers within the month of
                            // procDados.datames. For example, MinDias 1 and MaxDias 3 query days
                            // 01, 02 and 03.
                            for (int nDias = procDados.MinDias; nDias <= procDados.MaxDias; nDias++)
                            {
                                csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, lc.rv, lc.cod_sit, " +
                                "lc.dt_mov, lc.cnpj_cpf, lc.chv_cfe, lc.vl_cfe, ws.num_nfce ";
                                csql += "FROM " + procDados.NomeTabelaLogCfe + " lc ";
                                // The WSArqs table name is built as month then two-digit year.
                                // MM=03 and yy=24 give wslinear0324_arqs, the reverse order of the
                                // log table name built further down.
                                csql += "LEFT JOIN wslinear" + procDados.datames.ToString("MM") + procDados.datames.ToString("yy") + "_arqs ws ";
                                csql += "ON lc.dt_doc = ws.data AND lc.caixa = ws.caixa AND lc.num_cfe = ws.num_nfce ";
                                csql += "AND ws.loja = " + procDados.Loja + " AND ";
                                csql += "lc.serie = ws.serie AND ";
                                csql += "lc.rv = ws.rv ";
                                csql += "INNER JOIN cadecf on cadecf.filial = " + procDados.Loja + " AND cadecf.caixa = lc.caixa ";
                                // The LEFT JOIN combined with ws.num_nfce IS NULL keeps only log
                                // rows with no WSArqs counterpart for the same date, caixa,
                                // number, store, serie and rv. The cadecf join limits results to
                                // caixas of tipo 3 in this store, and rows without rv or key are
                                // excluded.
                                csql += "WHERE cadecf.tipo = 3 and lc.rv > 0 and lc.chv_cfe <> '' and ws.num_nfce IS NULL";

                                if (procDados.filtros != null && !string.IsNullOrEmpty(procDados.filtros.csqlFiltroLogCFeSemData))
                                {
                                    // The filter text is concatenated directly after the WHERE
                                    // clause with no separator, so it must begin with its own
                                    // leading space and connective. The day is zero-padded, so day
                                    // 5 becomes '...-05'.
                                    csql += $"{procDados.filtros.csqlFiltroLogCFeSemData} and lc.dt_doc = '{procDados.datames.ToString("yyyy-MM")}-{string.Format("{0:00}", nDias)}'";
                                }
                                else
                                {
                                    csql += $" and lc.dt_doc = '{procDados.datames.ToString("yyyy-MM")}-{string.Format("{0:00}", nDias)}'";
                                }

                                System.Data.DataTable registrosFaltantes = EvneNex.Model.BaseModel.ExecutaQueryDT(csql, connWSLinear);
                                log.CriarLog("Iniciando Processamento de Registros Faltantes WSArqs csql = " + csql, false, false, false);

                                // A null or empty result only produces a log line, and the loop
                                // moves on to the next day.
                                if (registrosFaltantes == null || registrosFaltantes.Rows.Count <= 0)
                                {
                                    log.CriarLog("Loja: " + procDados.Loja + " / Data: " + string.Format("{0:00}", nDias) + "/" + procDados.datames.ToString("MM/yyyy") + " Nenhum registro faltante na WSArqs localizado csql = " + csql, false, false, false);
                                }
                                else
                                {
                                    foreach (System.Data.DataRow dr in registrosFaltantes.Rows)
                                    {
                                        regDB_cod_sit = dr["cod_sit"].ToString();

                                        regDB_motivo = "";
                                        cStat = 0;
                                        Status_Arq = 0;
                                        // Maps the log situation code to a file status. '00'
                                        // becomes status 1, cStat 100, code '01'. '02' becomes
                                        // status 2, cStat 101. '05' becomes status 4, cStat 102.
                                        // '04' becomes status 10, cStat 110. '09', '99' and any
                                        // other code become status 9 with cStat 0 and an empty
                                        // reason.
                                        switch (regDB_cod_sit)
                                        {
                                            case "00":
                                                regDB_cod_sit = "01";
                                                cStat = 100;
                                                Status_Arq = 1;
                                                regDB_motivo = "Autorizado o uso da NF-e";
                                                break;
                                            case "02":
                                                cStat = 101;
                                                Status_Arq = 2;
                                                regDB_motivo = "Cancelamento de NF-e homologado";
                                                break;
                                            case "99":
                                                Status_Arq = 9;
                                                break;
                                            case "05":
                                                regDB_cod_sit = "04";
                                                Status_Arq = 4;
                                                cStat = 102;
                                                regDB_motivo = "Inutilização de número homologado";
                                                break;
                                            case "09":
                                                Status_Arq = 9;
                                                break;
                                            case "04":
                                                Status_Arq = 10;
                                                cStat = 110;
                                                regDB_motivo = "Uso denegado";
                                                break;
                                            default:
                                                Status_Arq = 9;
                                                regDB_cod_sit = "99";
                                                break;
                                        }

                                        // The document date feeds both the CydeRoArqs constructor
                                        // and Data, so the record is tied to the day of the
                                        // document, not the day being processed.
                                        DateTime dataTime = Convert.ToDateTime(dr["dt_doc"]);
                                        CydeRoArqs arqReg = new CydeRoArqs(dataTime, connWSLinear);
                                        arqReg.Data = dataTime;

                                        // A NULL dt_mov converts to an empty string through
                                        // DBNull.ToString, so the movement date falls back to the
                                        // document date.
                                        if (String.IsNullOrEmpty(dr["dt_mov"].ToString()))
                                            arqReg.Datamov = arqReg.Data;
                                        else
                                            arqReg.Datamov = Convert.ToDateTime(dr["dt_mov"]);

                                        // Hora is the time this process runs, not the time of the
                                        // sale.
                                        arqReg.Hora = DateTime.Now.ToString("HH:mm");
                                        arqReg.Caixa = Convert.ToInt32(dr["caixa"]);
                                        arqReg.Loja = Convert.ToInt32(procDados.Loja);
                                        arqReg.Cpfcnpj = dr["cnpj_cpf"].ToString();
                                        arqReg.ChaveNFe = dr["chv_cfe"].ToString();
                                        // The id is looked up by access key in the configured
                                        // WSLinear arqs table. It is later passed to the XML
                                        // rebuild, transmission and divergence calls.
                                        arqReg.Id = (new wsLinear_arqs()).RetoronaIDporChave(dr["chv_cfe"].ToString(), procDados.TabelaWSLinearArqs); ;


                                        // In the standard 44-character NF-e access key, index 34
                                        // is the emission-type digit. A key shorter than 35
                                        // characters throws here, which reaches the outer catch
                                        // and aborts the run.
                                        if (dr["chv_cfe"].ToString().Substring(34, 1) == "1")
                                        {
                                            // Looks for the same caixa, serie, date and rv
                                            // appearing more than once in the log table. The table
                                            // name is store padded to three digits, then yy then
                                            // MM. Store 5 with yy=24, MM=03 gives log005cfe2403.
                                            csql = "SELECT lc.dt_doc, lc.caixa, lc.serie, lc.rv, lc.vl_cfe, COUNT(lc.rv) AS qt ";
                                            csql += "FROM log" + procDados.Loja.ToString().PadLeft(3, '0') + 
                                                    "cfe" + procDados.datames.ToString("yy") + procDados.datames.ToString("MM") + " lc ";
                                            csql += "WHERE lc.caixa = " + arqReg.Caixa + " and lc.serie = " + Convert.ToInt32(dr["serie"]) + " ";
                                            csql += "and lc.dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + "' and lc.rv = " + Convert.ToInt64(dr["rv"]) + " ";
                                            csql += "GROUP BY lc.dt_doc,lc.caixa,lc.serie,lc.rv,lc.vl_cfe ";
                                            csql += "HAVING qt > 1";

                                            System.Data.DataTable registrosDuplicados = EvneNex.Model.BaseModel.ExecutaQueryDT(csql);
                                            if (registrosDuplicados == null || registrosDuplicados.Rows.Count <= 0)
                                            {
                                                arqReg.Tipo_Arq = 1;
                                            }
                                            else
                                            {
                                                // Duplicated normal-emission documents become type
                                                // 3. A contingency-status record among them becomes
                                                // status 3, which none of the file-name cases below
                                                // handles, so it keeps the '-Pendente' name.
                                                arqReg.Tipo_Arq = 3;

                                                if (Status_Arq == 9)
                                                    Status_Arq = 3;
                                            }
                                        }
                                        else
                                            arqReg.Tipo_Arq = 2;

                                        // Sets a default file name from the type: '-Pendente.'
                                        // plus caixa padded to three digits for type 3, otherwise
                                        // '-ContOff.xml'.
                                        switch (arqReg.Tipo_Arq)
                                        {
                                            case 3:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-Pendente." + string.Format("{0:D3}", dr["caixa"]);
                                                break;
                                            default:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-ContOff.xml";
                                                break;
                                        }

                                        // Known statuses replace the default name. For key K,
                                        // caixa 7 and status 1, the name becomes
                                        // 'NFeK-procNFe.007'. Statuses 3 and 9 keep the name
                                        // chosen above.
                                        switch (Status_Arq)
                                        {
                                            case 1:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-procNFe." + string.Format("{0:D3}", dr["caixa"]);
                                                break;
                                            case 2:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-CancNFe." + string.Format("{0:D3}", dr["caixa"]);
                                                break;
                                            case 4:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-InutNFe." + string.Format("{0:D3}", dr["caixa"]);
                                                break;
                                            case 10:
                                                arqReg.NomeArq = "NFe" + dr["chv_cfe"].ToString() + "-DenegNFe." + string.Format("{0:D3}", dr["caixa"]);
                                                break;
                                        }

                                        arqReg.Status_Arq = Status_Arq;
                                        arqReg.ChaveNFe = dr["chv_cfe"].ToString();
                                        arqReg.Rv = Convert.ToInt32(dr["rv"]);
                                        arqReg.Num_Nfce = Convert.ToInt32(dr["num_cfe"]);
                                        arqReg.Serie = Convert.ToInt32(dr["serie"]);
                                        arqReg.WsCstat = cStat;
                                        arqReg.WsxMotivo = regDB_motivo;
                                        // Check_Rx is set to 1 for every record built here.
                                        arqReg.Check_Rx = 1;
                                        arqReg.VlrNFCe = Convert.ToDecimal(dr["vl_cfe"].ToString());

                                        log.CriarLog("Registro Faltante WSArqs Loja " + arqReg.Loja + " Data " + arqReg.Data.ToString() + ", caixa = " + arqReg.Caixa +
                                            " serie = " + arqReg.Serie + " num_nfce = " + arqReg.Num_Nfce, false, false, false);

                                        #region Reprocessamento do XML
                                        // Only authorized and cancelled records have their XML
                                        // rebuilt and stored. Every other status goes straight to
                                        // the insert step.
                                        if (arqReg.Status_Arq == 1 || arqReg.Status_Arq == 2)
                                        {
                                            List<WSRow> lstXmlParaDownload = new List<WSRow>();

                                            // A single-row list describing this record, in the
                                            // shape ThRecriarArquivosNFCe expects.
                                            lstXmlParaDownload.Add(new WSRow() { idregistro = arqReg.Id, strDataRec = arqReg.Data.Value.ToString("yyyy-MM-dd"), StrChaveNFe = arqReg.ChaveNFe, nCaixa = arqReg.Caixa, nStatus = arqReg.Status_Arq,
                                            Status_arq = arqReg.Status_Arq, nLojaNFCe = arqReg.Loja, iSerieNFCe = arqReg.Serie, lNumNFCe = arqReg.Num_Nfce,
                                             lNRV = arqReg.Rv, n_cStat = arqReg.WsCstat.ToString(), iTipoArq = arqReg.Tipo_Arq, modelo = arqReg.Cod_Mod});

                                            string strArquivo = "";
                                            try
                                            {                                                    
                                                List<string> lstArqSucesso = new List<string>();
                                                List<FileParameter> lstFileParameter = new List<FileParameter>();                                       
                                                // Fills lstFileParameter by ref with the rebuilt
                                                // files. Each entry carries a file name and its text
                                                // content.
                                                new PainelNFCe().ThRecriarArquivosNFCe(lstXmlParaDownload, ref lstFileParameter, true);

                                                if (lstFileParameter.Count > 0)
                                                {
                                                    // The temporary folder is relative to the process
                                                    // working directory and is deleted again in finally.
                                                    if (!Directory.Exists("Rec_XMLTEMP"))
                                                    {
                                                        Directory.CreateDirectory("Rec_XMLTEMP");
                                                    }

                                                    foreach (var item in lstFileParameter)
                                                    {
                                                        // Setting strArquivo also signals to the finally
                                                        // block that at least one file was written, which
                                                        // triggers deletion of the folder.
                                                        strArquivo = "Rec_XMLTEMP/" + item.FileName;
                                                        File.WriteAllText(strArquivo, item.File);
                                                        XmlDocument myXmlDocument = new XmlDocument();
                                                        myXmlDocument.Load(strArquivo);
                                                        string _xmlNFe = myXmlDocument.InnerXml;
                                                        // The XML is serialized into a typed object
                                                        // according to the file type derived from its path.
                                                        // A null result skips storing that file, so it never
                                                        // counts as a success.
                                                        dynamic objResult = Util.SerializarXML(
                                                                                           Util.RetornarTipoArquivo(strArquivo),
                                                                                           ref _xmlNFe,
                                                                                           ref myXmlDocument);

                                                        string strRetornoProcessamento = "";

                                                        if (objResult != null)
                                                        {
                                                            bool bProcessado = false;

                                                            // The file name chooses the XML type and situation
                                                            // code passed to GravarWSArqs: procNFe uses '00' and
                                                            // CancNFe uses '02'. arqReg is passed by ref, so the
                                                            // call can change the record used by the insert step
                                                            // below.
                                                            if (item.FileName.Contains("procNFe"))
                                                            {
                                                                bProcessado = XMLPendenteBDMysql.GravarWSArqs(TipoXML.NFe, myXmlDocument, _xmlNFe, objResult, new FileInfo(strArquivo), ref arqReg, "00", ref strRetornoProcessamento);
                                                            }
                                                            else if (item.FileName.Contains("CancNFe"))
                                                            {
                                                                bProcessado = XMLPendenteBDMysql.GravarWSArqs(TipoXML.CancNFe, myXmlDocument, _xmlNFe, objResult, new FileInfo(strArquivo), ref arqReg, "02", ref strRetornoProcessamento);
                                                            }
                                                            else if (arqReg.Status_Arq == 4)
                                                            {
                                                                bProcessado = XMLPendenteBDMysql.GravarWSArqs(TipoXML.InutNFe, myXmlDocument, _xmlNFe, objResult, new FileInfo(strArquivo), ref arqReg, "05", ref strRetornoProcessamento);
                                                            }

                                                            // A file counts as stored only when GravarWSArqs
                                                            // returns true and leaves no return message.
                                                            if (bProcessado && strRetornoProcessamento =="")
                                                            {
                                                                lstArqSucesso.Add(item.FileName);
                                                            }
                                                        }
                                                    }

                                                    
                                                }

                                                // Records success only when every rebuilt file was
                                                // stored. If the rebuild returned no files, both
                                                // counts are zero and the entry is still recorded.
                                                if (lstArqSucesso.Count == lstFileParameter.Count)
                                                {
                                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, arqReg.Loja, arqReg.Caixa, arqReg.Serie, Convert.ToDateTime(arqReg.Data), arqReg.Num_Nfce, arqReg.Rv.ToString(), 2, "", arqReg.Id);
                                                }
                                            }
                                            catch (Exception)
                                            {

                                            }
                                            finally
                                            {
                                                // Removes the whole temporary folder, including any
                                                // file from a failed rebuild, but only when a file
                                                // path was set.
                                                if (strArquivo != "" && Directory.Exists("Rec_XMLTEMP"))
                                                {
                                                    Directory.Delete("Rec_XMLTEMP", true);
                                                }
                                            }
                                        }
                                        #endregion

                                        // Inserts only when no row in the record's table has this
                                        // access key. Single quotes are doubled because the key is
                                        // embedded in the filter text.
                                        if (Convert.ToInt64(DBHelper.LerNome(arqReg.NomeTabela, $"chaveNfe = '{arqReg.ChaveNFe.Replace("'", "''")}'", "id", "N")) <= 0)
                                        {
                                            try
                                            {
                                                arqReg.InserirOuAtualizarDiferencas();

                                                // Waits 300 ms after each insert before transmitting
                                                // or consulting.
                                                System.Threading.Thread.Sleep(300);

                                                if (arqReg.Status_Arq == 9)
                                                {
                                                    // The contingency folder is the configured CONT path
                                                    // plus a per-store subfolder. Store 5 gives
                                                    // '...\LJ005'.
                                                    strPastaContingencia = Util.GetPathPastaCONT();
                                                    strPastaContingencia = strPastaContingencia + $@"\LJ{String.Format("{0:000}", arqReg.Loja)}";

                                                    if (!System.IO.Directory.Exists(strPastaContingencia))
                                                        System.IO.Directory.CreateDirectory(strPastaContingencia);

                                                    // The contingency file name is the key with
                                                    // '-ContOff.xml.' and the caixa padded to three
                                                    // digits.
                                                    nomeArqConting = "NFe" + arqReg.ChaveNFe + "-ContOff.xml." + Convert.ToInt32(dr["caixa"]).ToString("000");
                                                    strCaminhoRetornoEnvio = (strPastaContingencia + @"\" + nomeArqConting);

                                                    // Rebuilds and transmits the contingency XML with
                                                    // layout version '4.00'. strCaminhoRetornoEnvio is
                                                    // passed by ref along with the message. A false
                                                    // result records a failure divergence with an
                                                    // explanatory text.
                                                    if (MonitorNFCe.RecriarXML(Convert.ToInt32(dr["caixa"]), arqReg.Loja, Convert.ToInt32(dr["serie"]), arqReg.Num_Nfce, arqReg.ChaveNFe, "4.00", arqReg.Tipo_Arq, ref strMensagemRetorno, Convert.ToInt64(dr["rv"]), Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd"), "", arqReg.Id, ref strCaminhoRetornoEnvio))
                                                    {
                                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, arqReg.Loja, arqReg.Caixa, arqReg.Serie, Convert.ToDateTime(arqReg.Data), arqReg.Num_Nfce, arqReg.Rv.ToString(), 2, "", arqReg.Id);
                                                    }
                                                    else
                                                    {
                                                        _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, arqReg.Loja, arqReg.Caixa, arqReg.Serie, Convert.ToDateTime(arqReg.Data), arqReg.Num_Nfce, arqReg.Rv.ToString(), 2, "Contingencia inserida na WSArqs, porém não foi possível transmiti-la automaticamente e processar na LogCFe, verifique.", arqReg.Id);
                                                    }
                                                }
                                                else
                                                {
                                                    // Non-contingency records are consulted by access
                                                    // key, and a success divergence is recorded
                                                    // regardless of what the consultation reports.
                                                    FrmMonitor.WsConsultarChaveNFCe(arqReg.Caixa, arqReg.Loja, arqReg.ChaveNFe, ref oConexaoNFCe, ref oProtocoloEnvioNFCe, arqReg.Num_Nfce, arqReg.Serie, arqReg.Rv, arqReg.Data.Value.ToString("yyyy-MM-dd"), arqReg.Id, arqReg.Tipo_Arq);

                                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, 1, arqReg.Loja, arqReg.Caixa, arqReg.Serie, Convert.ToDateTime(arqReg.Data), arqReg.Num_Nfce, arqReg.Rv.ToString(), 2, "", arqReg.Id);
                                                }
                                            }
                                            catch (Exception)
                                            {
                                                // Any failure in the insert or its follow-up is
                                                // recorded as a failure divergence with id 0 instead
                                                // of the record id.
                                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, 0, arqReg.Loja, arqReg.Caixa, arqReg.Serie, Convert.ToDateTime(arqReg.Data), arqReg.Num_Nfce, arqReg.Rv.ToString(), 2, "Não foi possível gravar na WSLinearArqs", 0);
                                            }
                                        }

                                        registrosFaltantes.Dispose();

                                        // Pauses 500 ms after each record, except on the last day
                                        // of the range.
                                        if (nDias < procDados.MaxDias)
                                        {
                                            System.Threading.Thread.Sleep(500);
                                        }
                                    }
                                }
                            }

                            // Reached only after every day has been processed without an exception
                            // escaping.
                            return true;
                        }
                        catch (Exception ex)
                        {
                            log.CriarLog("Erro no processamento de Registros Faltantes WSArqs: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                            // The error is logged with its stack trace, then rethrown so the
                            // caller still sees the failure.
                            throw;
                        }
                }
            }
        }
    }
}
