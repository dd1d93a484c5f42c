/*
 * Manually triggered reprocessing of NFCe files: it rebuilds XMLs from the database in batches,
 * reprocesses single notes through a temporary file, restores RV files from the supervisor's log
 * folder and moves contingency XMLs into per-store folders. Each WS* starter checks one static
 * flag, aborts any previous thread held in its field, and starts a new low-priority background
 * thread on a worker method here or elsewhere. The static flags, thread fields and the shared
 * Random are held by the class, so every caller and thread works on the same values. Most methods
 * catch their own errors, log them through CriarLog and report failure as false rather than
 * throwing.
 */
using AutoMapper;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using EvneNex.Model;
using DorveTo.Model;
using DorveTo.Model.Processamentos;
using System.Xml.Serialization;
using System.Data;
using System.Diagnostics;
using System.Threading;
using System.Linq;
using EvneNex.DB;
using LinearEstruturaXML;
using System.Xml;
using TaltaBex;
using VelleTo;

using static EvneNex.Util;
using static EvneNex.DB.ArquivoIni;
using static TaltaBex.ProcessamentosNFCe;
using DorveTo.Controllers;
using static EvneNex.Model.BaseModel;

namespace DorveTo.Model
{
    public partial class MonitorNFCe : BaseModel
    {
        public MonitorNFCe() { }
        /// <summary>
        /// Processar_Rejeicao_526 sets this to true when it starts.
        /// </summary>
        public static bool bTrExec = false;
        public static bool bTrExecGED = false;
        public static bool bTrExecProtGED = false;
        public static bool bTrExecRej526 = false;
        public static bool bTrExecSinc = false;
        private static bool bTrExecEnvioGED = false;
        private int NumThreads = 1;
        public static bool bTrExecRegRetroativo = false;
        /// <summary>
        /// Rebuilds one XML per note in a JSON list through clsRecriar, writing it to a path chosen
        /// by the note's iTipoArq. Only contingency notes (type 2) are then loaded and sent on to
        /// Processar_NFCe. Any exception ends the whole batch, so notes after the failing one are
        /// not rebuilt.
        /// </summary>
        public static void Recriar_XML_Tributacao_Lote(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            
            string sFile = "";
            // This runs before the try, so a non-numeric parameter value throws to the caller
            // instead of being logged.
            int iTipoAmbiente = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N"));
            clsRecriar Rec = new clsRecriar();
            LinearEstruturaXML.NFE.BaseNF.Informacoes.infNFe InfNFe = new LinearEstruturaXML.NFE.BaseNF.Informacoes.infNFe();
            XmlDocument XmlNFCe = new XmlDocument();
            // ZipCN and XMLCN are passed by ref to every RecriarXMLMYSQL call, so they carry over
            // from one note to the next.
            object ZipCN = null;
            string XMLCN = "";
            string sChaveNFe = "";

            try
            {
                // Prepares the Temp folder that the fallback branch below writes into.
                ValidaPath(clsGeralBM.RetornaDiretorioBase() + @"\Temp");

                foreach (WSRow nota in Newtonsoft.Json.JsonConvert.DeserializeObject<List<WSRow>>(Convert.ToString(Consulta.ParametroConsulta)))
                {
                    sChaveNFe = nota.StrChaveNFe;
                    // The key is concatenated into the file path, so a key holding path separators
                    // or ".." is logged and the note is skipped.
                    if (!ChaveNFeCompoeNomeArquivo(sChaveNFe))
                    {
                        CriarLog("Chave NFe inválida para nome de arquivo: " + sChaveNFe, "MonitorNFCe", "Recriar_XML_Tributacao_Lote");
                        continue;
                    }
                    if (nota.iTipoArq == 2) {
                        sFile = GetPathPastaCONT();
                        // Store and register are padded to three digits; store 5, register 12
                        // gives "LJ005\NFe<key>-ContOff.xml.012".
                        sFile = sFile + "\\LJ" + nota.nLojaNFCe.ToString("000");
                        sFile = sFile + "\\NFe" + sChaveNFe + "-ContOff.xml." + nota.nCaixa.ToString("000");
                    }
                    else if (nota.iTipoArq == 3) {
                        sFile = GetPathPastaPEND();
                        sFile = sFile + "\\LJ" + nota.nLojaNFCe.ToString("000");
                        sFile = sFile + "\\NFe" + sChaveNFe + "-Pendente.xml." + nota.nCaixa.ToString("000");
                    }
                    else {
                        // Any other iTipoArq is written to the Temp folder with the pending name,
                        // not into a store folder.
                        sFile = clsGeralBM.RetornaDiretorioBase() + @"\Temp";
                        sFile = sFile + "\\NFe" + sChaveNFe + "-Pendente.xml." + nota.nCaixa.ToString("000");
                    }
                    if (Rec.RecriarXMLMYSQL(ref sChaveNFe, ref ZipCN, ref XMLCN, nota.nLojaNFCe.ToString(), nota.nCaixa.ToString(), nota.iSerieNFCe.ToString(), nota.lNumNFCe.ToString(), nota.lNRV.ToString(), false, nota.strDataRec, nota.strDataRec, "4.00", iTipoAmbiente, sFile))
                    {
                        // RecriarXMLMYSQL takes the key by ref and may replace it, so the note is
                        // updated with the value it returned.
                        nota.StrChaveNFe = sChaveNFe;
                        if (nota.iTipoArq == 2) {
                            // XmlNFCe is reused across notes; Load replaces the previous contents.
                            XmlNFCe.Load(sFile);
                            ProcessamentosNFCe ProcessaNFCe = new ProcessamentosNFCe();

                            // The contingency file is processed as TipoXML.Pendente, using the
                            // note's RV number, store, register and reception date.
                            ProcessaNFCe.Processar_NFCe(RemoveXMLDeclaration(XmlNFCe.InnerXml), ProcessamentosNFCe.TipoXML.Pendente, nota.lNRV, Convert.ToInt32(nota.nLojaNFCe), Convert.ToInt32(nota.nCaixa), nota.strDataRec, "00", true);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                CriarLog("Erro ao Recriar XML: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "Recriar_XML_Tributacao_Lote");
            }
        }
        /// <summary>
        /// A null key becomes "" and passes, as does an empty key; only invalid file-name
        /// characters or ".." make it fail.
        /// </summary>
        private static bool ChaveNFeCompoeNomeArquivo(string sChave)
        {
            string sNome = sChave ?? "";
            return sNome.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && !sNome.Contains("..");
        }
        /// <summary>
        /// Returns true both when a thread is started and when one is already running; false only
        /// if starting it threw. The gate is bTrExecGED, and the new thread gets the branch list
        /// under the "Filiais" key.
        /// </summary>
        public static bool WSProcessarPendente_Processamento(string listaFiliais = "")
        {
            try
            {
                Dictionary<string, object> data = new Dictionary<string, object>();
                data.Add("Filiais", listaFiliais);

                if (!bTrExecGED)
                {
                    CriarLog("Processar arquivos Pendentes de Processamento", "WsNFCe", "ProcessarWSLinear", true);
                    CriarLog("Iniciando Processamento de Pendentes de Processamento", "MonitorNFCe", "WSProcessarPendente_Processamento");
                    if (tPendProc != null)
                    {
                        // A thread left over from an earlier call is aborted before its field is
                        // replaced, so at most one is referenced here.
                        tPendProc.Abort();
                    }
                    tPendProc = new System.Threading.Thread(TrProcessarXMLPendenteBDMysql);
                    tPendProc.IsBackground = true;
                    tPendProc.Priority = ThreadPriority.Lowest;
                    CriarLog("Iniciando Thread Pendente GED", "MonitorNFCe", "WSProcessarPendente_Processamento");
                    tPendProc.Start(data);
                }
                else
                {
                    CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSProcessarPendente_Processamento");
                }
                return true;
            }
            catch (Exception ex)
            {
                CriarLog(ex.Message, "MonitorNFCe", "WSProcessarPendGED", false, true);
                return false;
            }

        }    
        /// <summary>
        /// Casting to dynamic defers overload choice for ProcessarManutencaodeRegistros to run
        /// time, based on the actual type of data. The using block disposes the object even when
        /// the call throws.
        /// </summary>
        public static void TrProcessarDivergencias_WS_LogCFe(object data = null)
        {
            try
            {                
                using (ManutencaoRegistros proc = new ManutencaoRegistros())                                   
                    proc.ProcessarManutencaodeRegistros((dynamic)data);                                    
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Fills both ref arguments from data through a runtime-bound call. On failure it only
        /// logs, so the caller keeps whatever the refs held or had already been given.
        /// </summary>
        public static void RetornarFiltrosProcessamento(object data, ref WSFiltros filtros, ref TipoExecProcessamento iTipoProc)
        {            
            try
            {
                DorveTo.Model.Processamentos.FiltrosProcessamento.Retornar((dynamic)data, ref filtros, ref iTipoProc);
            }
            catch (Exception ex)
            {
                CriarLog($"Falha ao gerar os filtros do processamento: {ex.Message} / {ex.StackTrace}", "MonitorNFCe", "RetornarFiltrosProcessamento");
            }
        }
        /// <summary>
        /// Thread entry for tProtGED. It logs only the stack trace and then rethrows.
        /// </summary>
        public static void Processar_Protocolos_GED()
        {
            try
            {
                DorveTo.RenneTra.clsGED Ged = new RenneTra.clsGED();
                Ged.GED_ProcessarProtocolos();
            }
            catch (Exception ex)
            {
                CriarLog("Erro ao processar protocolos GED: " + ex.StackTrace);
                throw;
            }
        }
        /// <summary>
        /// Same starter pattern as WSProcessarPendente_Processamento, gated by bTrExecProtGED and
        /// running Processar_Protocolos_GED on tProtGED.
        /// </summary>
        public static bool WSProcessarProtocolosGED()
        {
            try
            {
                if (!bTrExecProtGED)
                {
                    CriarLog("Processar protocolos de arquivos enviado ao GED", "MonitorNFCe", "WSProcessarProtocolosGED", true);
                    CriarLog("Iniciando Processamento de protocolos GED", "MonitorNFCe", "WSProcessarProtocolosGED");
                    if (tProtGED != null)
                    {
                        tProtGED.Abort();
                    }
                    tProtGED = new System.Threading.Thread(Processar_Protocolos_GED);
                    tProtGED.IsBackground = true;
                    tProtGED.Priority = ThreadPriority.Lowest;
                    CriarLog("Iniciando Thread Protocolos GED GED", "MonitorNFCe", "WSProcessarProtocolosGED");
                    tProtGED.Start();
                }
                else
                {
                    CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSProcessarProtocolosGED");
                }
                return true;
            }
            catch (Exception ex)
            {
                CriarLog(ex.Message, "MonitorNFCe", "WSProcessarProtocolosGED", false, true);
                return false;
            }

        }
        /// <summary>
        /// Same starter pattern, gated by bTrExecRej526 and running Processar_Rejeicao_526 on
        /// tRej526.
        /// </summary>
        public static bool WSProcessarRejeicao526()
        {
            try
            {
                if (!bTrExecRej526)
                {
                    CriarLog("Processar Rejeições de Pendentes 526", "MonitorNFCe", "WSProcessarRejeicao526", true);
                    CriarLog("Iniciando Processamento Rejeições de Pendentes 526", "MonitorNFCe", "WSProcessarRejeicao526");
                    if (tRej526 != null)
                    {
                        tRej526.Abort();
                    }
                    tRej526 = new System.Threading.Thread(Processar_Rejeicao_526);
                    tRej526.IsBackground = true;
                    tRej526.Priority = ThreadPriority.Lowest;
                    CriarLog("Iniciando Thread Rejeições de Pendentes 526", "MonitorNFCe", "WSProcessarRejeicao526");
                    tRej526.Start();
                }
                else
                {
                    CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSProcessarRejeicao526");
                }
                return true;
            }
            catch (Exception ex)
            {
                CriarLog(ex.Message, "MonitorNFCe", "WSProcessarProtocolosGED", false, true);
                return false;
            }

        }
        /// <summary>
        /// Scans the pending folder's LJ* store folders and their Rej* subfolders, then sends every
        /// *.xml* file found to Processar_NFCe as pending. Each file is deleted after it is
        /// processed.
        /// </summary>
        public static void Processar_Rejeicao_526()
        {            
            try
            {
                XmlDocument xDoc = new XmlDocument();
                bTrExec = true;
                ArquivoIni objIni = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
                ProcessamentosNFCe ProcessaNFCe = new ProcessamentosNFCe();
                string sFileEnviarPath = "";
                sFileEnviarPath = GetPathPastaPEND();
                // Creates the pending folder when absent, so GetDirectories cannot fail on a
                // missing root.
                if (!Directory.Exists(sFileEnviarPath))
                {
                    Directory.CreateDirectory(sFileEnviarPath);
                }
                DirectoryInfo dirAreaPend = new DirectoryInfo(sFileEnviarPath);
                DirectoryInfo[] DirEnviar = dirAreaPend.GetDirectories("LJ*");
                CriarLog("Validar diretorios de CONTINGENCIA");
                foreach (DirectoryInfo d1 in DirEnviar)
                {
                    // Errors are caught per store folder. A failing file is not deleted, the rest
                    // of that store is skipped, and the next store still runs.
                    try
                    {
                        DirectoryInfo[] Subdir2 = d1.GetDirectories("Rej*");
                        foreach (DirectoryInfo d2 in Subdir2)
                        {
                            FileInfo[] FilesEnviar2 = d2.GetFiles("*.xml*");
                            foreach (FileInfo f2 in FilesEnviar2)
                            {
                                xDoc.Load(f2.FullName);
                                // Reads the first attribute of the NFe's first child, drops its
                                // first three characters and takes the eight characters at index
                                // 35 to 42. For a 3-character prefix plus a 44-digit key, these
                                // are the eight digits before the last one.
                                long lNRV = Convert.ToInt64(xDoc.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes.Item(0).InnerText.Substring(3).Substring(35, 8));
                                // The store number comes from the folder name after "LJ" ("LJ005"
                                // gives 5). The register comes from the file name's last three
                                // characters ("...xml.012" gives 12).
                                ProcessaNFCe.Processar_NFCe(xDoc.InnerXml, ProcessamentosNFCe.TipoXML.Pendente, lNRV, Convert.ToInt32(d1.Name.Substring(2)), Convert.ToInt32(EvneNex.Util.Right(f2.Name, 3)), "", "00", true);

                                File.Delete(f2.FullName);
                            }
                        }
                    }
                    catch (Exception ex2)
                    {
                        CriarLog($"Erro ao pastas do diretório: {ex2.Message} / {ex2.StackTrace} no diretorio {d1.FullName}", "MonitorNFCe", "Processar_Rejeicao_526");
                    }

                }

            }
            catch (Exception ex)
            {
                CriarLog(ex.Message, "MonitorNFCe", "Processar_Rejeicao_526", false, true);
            }
        }
        public static void TrProcessarRegistrosRetroativos()
        {
            try
            {
                DorveTo.Model.Processamentos.ProcessarRegistrosRetroativos.Executar();
            }
            catch (Exception)
            {
                throw;
            }
        }        
        /// <summary>
        /// Finds the note's row in the month's wslinear table and recreates its XML into a
        /// temporary file. It then runs XMLPendenteBDMysql.Processar on that file and deletes it.
        /// It returns true once processing ran, even if Erros received messages.
        /// </summary>
        public static bool ReprocessarXML(int nCaixa, int nLojaNFCe, int Serie, long NumNFCe, string StrChaveNFe, string LayoutNFCe, int iTipoArq, ref string Erros, long lNRV, string strDataRec, double idregistro)
        {
            try
            {
                PainelNFCe painel = new PainelNFCe();
                string sPathBase = clsGeralBM.RetornaDiretorioBase();
                // The temporary name uses a random number from 1 to 499999999 in the base
                // directory, for example "xmlrec12345.tmp".
                string sFile = sPathBase + "\\xmlrec" + random.Next(1, 500000000).ToString() + ".tmp";
                DataTable dt = new DataTable();
                WSRow row = RetornarWSRow(nCaixa, nLojaNFCe, Serie, NumNFCe, StrChaveNFe, LayoutNFCe, iTipoArq, lNRV, strDataRec, idregistro);
                if (row == null)
                {
                    // No WSRow could be built for these arguments, so nothing is queried and Erros
                    // is left unchanged.
                    return false;
                }
                if (!string.IsNullOrEmpty(sFile))
                {
                    if (!Directory.Exists(Path.GetDirectoryName(sFile)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(sFile));
                    }
                }


                // The table name comes from strDataRec formatted as MMyy (two-digit month, then
                // two-digit year), giving wslinearMMyy_arqs. RetornarCriterioWSArqs supplies the
                // filter clause built from the row.
                dt = BaseModel.ExecutaQueryDT("select '1'='1' as statuslogcfe," +
                    "ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, " +
                    "ws.rv, ws.num_nfce, ws.serie, ws.loja, " +
                    "ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, " +
                    "ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, " +
                    "ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod " +
                    " from wslinear" + Convert.ToDateTime(strDataRec).ToString("MMyy") + "_arqs ws" + RetornarCriterioWSArqs(row));
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Only the first matching row is used.
                    DataRow arq = dt.Rows[0];
                    // RecriarArquivo takes sFile by ref, so the path processed and deleted below
                    // is the one it leaves there.
                    if (painel.RecriarArquivo(arq, true, 0, clsGeralBM.RetornaDiretorioBase(), row.nLojaNFCe, ref sFile, iTipoArq, false, true))
                    {
                        XMLPendenteBDMysql.Processar(new FileInfo(sFile), row.nLojaNFCe, ref Erros);
                        if (File.Exists(sFile))
                        {
                            File.Delete(sFile);
                        }
                        return true;
                    }
                    else
                    {
                        // Appends to Erros, keeping any earlier messages. When no row is found,
                        // false is returned without adding a message.
                        Erros += "Não foi possível localizar ou recriar o arquivo";
                        return false;
                    }
                }

                return false;
            }

            catch (Exception ex)
            {
                CriarLog("Erro ao Reprocessar XML: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "ReprocessarXML");
                return false;
            }
        }

        /// <summary>
        /// Copies an RV file from the supervisor's log folder for the note's date into the store's
        /// RX folder. It never overwrites: an existing target or a missing source is an error.
        /// Every failure replaces Erros with its message instead of appending to it.
        /// </summary>
        public static bool ReprocessarRVSupervisor(int nCaixa, int nLojaNFCe, int Serie, long NumNFCe, string StrChaveNFe, string LayoutNFCe, int iTipoArq, ref string Erros, long lNRV, string strDataRec, double idregistro)
        {
            try
            {
                DateTime dtRegistro = Convert.ToDateTime(strDataRec);
                // NRV 1234 and register 7 give "RV001234.007".
                string arqRV = "RV" + lNRV.ToString("000000") + "." + nCaixa.ToString("000");
                string caminhoRV = GetPathPastaRX(nLojaNFCe);
                string caminhoSupervisor = EncontraCaminhoIniSUP(nLojaNFCe, "PASTALOGS");

                if (string.IsNullOrEmpty(caminhoSupervisor)) {
                    throw new ArgumentException("Não foi possível encontrar a pasta Logs do Supervisor de Vendas");
                }

                caminhoRV += "\\" + arqRV;
                // The source sits in a subfolder named by the date as ddMMyy under the
                // supervisor's PASTALOGS folder.
                caminhoSupervisor += "\\" + dtRegistro.ToString("ddMMyy") + "\\" + arqRV;

                if (File.Exists(caminhoRV))
                {
                    throw new ArgumentException("Arquivo RV " + arqRV + " já existe na pasta RX");
                }
                if (File.Exists(caminhoSupervisor))
                {
                    File.Copy(caminhoSupervisor, caminhoRV);
                }
                else {
                    throw new ArgumentException("Arquivo RV " + arqRV + " não encontrado na pasta logs do supervisor: " + caminhoSupervisor);
                }
                return true;

            }

            catch (Exception ex)
            {
                Erros = ex.Message;
                CriarLog("Erro ao Reprocessar RV: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "ReprocessarRV");
                return false;
            }
        }

        /// <summary>
        /// Moves every contingency XML in PathOrigem into the contingency folder of the store whose
        /// CNPJ matches the key in its name. Files without a matching store stay where they are.
        /// The first copy or delete error stops the loop and returns false.
        /// </summary>
        public static bool Realocar_XMLs_Contingencia(string PathOrigem)
        {
            try
            {
                // The mask is "NFe", then 44 single-character wildcards for the key, then the
                // contingency suffix, matching names like those written by
                // Recriar_XML_Tributacao_Lote.
                string sFile_Off = "NFe????????????????????????????????????????????-ContOff.xml*";
                string sFileCopiar = "";
                string sFile = GetPathPastaCONT();
                // Adds a trailing backslash so the store folder can be appended directly.
                sFile = sFile.EndsWith("\\") ? sFile : sFile + "\\";



                System.IO.DirectoryInfo dir = new System.IO.DirectoryInfo(PathOrigem);
                foreach (FileInfo f in dir.GetFiles(sFile_Off))
                {
                    // Takes the 44 characters after "NFe" as the key, then the 14 characters from
                    // index 6 of that key as the CNPJ for the lookup.
                    Empresa emp = Empresa.LocalizarPorCNPJ(f.Name.Substring(3, 44).Substring(6, 14), false);
                    if (emp != null)
                    {
                        sFileCopiar = sFile + "LJ" + Convert.ToInt32(emp.Emp_Codigo).ToString("000") + "\\";
                        // Copies with overwrite, then deletes the source, giving a move that
                        // replaces an existing file. The LJnnn folder is not created here.
                        System.IO.File.Copy(f.FullName, sFileCopiar + f.Name, true);
                        System.IO.File.Delete(f.FullName);
                    }


                }
                return true;
            }
            catch (Exception ex)
            {
                CriarLog("Erro ao tentar copiar arquivos da pasta RAIZ: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "Realocar_XMLs_Contingencia");
                return false;
            }
        }
        public static bool bFinalizaProcSefaz = false;
        /// <summary>
        /// Shared generator for the temporary file names in ReprocessarXML.
        /// </summary>
        public static Random random = new Random();
    }
}
