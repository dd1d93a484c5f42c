/*
 * Sends stored NFC-e XML files to a GED service, creates the per-store working folders, and
 * rebuilds missing pending and inutilization XMLs in batches. WsEnviar_XMLs_GED starts
 * Enviar_XMLs_GED on a background thread. That method reads the unsent rows of each matching
 * "arqs" table, builds each file path from the row's date, store and register, and passes the
 * loaded XML to clsGED. Both Recriar methods take the item list as JSON in
 * Consulta.ParametroConsulta and work through it item by item. ValidaSefazContinuaProcessamento
 * and the GED starter keep their state in static fields shared by the partial class.
 */
using AutoMapper;
using LinearEstruturaXML.NFE.BaseNF.Informacoes;
using LinearEstruturaXML.NFE.Utils;
using VelleTo;
using VelleTo.NFeLib.Funcoes;
using TaltaBex;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization.Json;
using System.Threading;
using System.Xml;
using DorveTo.Controllers;
using DorveTo.RenneTra;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Repositorio;
using EvneNex.Services;

namespace DorveTo.Model
{
    public partial class MonitorNFCe : BaseModel
    {
        /// <summary>
        /// Resolves both paths to absolute form and reports whether the file path starts with the
        /// folder path plus a separator, ignoring case. An empty folder means the current
        /// directory. The separator is added so a folder such as "C:\Temp" does not match
        /// "C:\Temp2\x.xml". The callers skip an item when this returns false.
        /// </summary>
        private static bool CaminhoDentroDaPasta(string pasta, string arquivo)
        {
            try
            {
                // Trimming and then appending one separator makes a folder given with or without a
                // trailing slash produce the same prefix.
                string pastaCompleta = Path.GetFullPath(string.IsNullOrEmpty(pasta) ? "." : pasta).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
                string arquivoCompleto = Path.GetFullPath(arquivo);
                return arquivoCompleto.StartsWith(pastaCompleta, StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                // GetFullPath throws on invalid characters or malformed paths, and such paths are
                // reported as not inside the folder.
                return false;
            }
        }

        /// <summary>
        /// Returns a non-empty message only when SEFAZ processing should stop; it also sets the
        /// shared bFinalizaProcSefaz flag. A failure that arrives after a gap of over 1.5 minutes
        /// resets the count to 0, including its own increment. Trace after a quiet period, with
        /// failures A, B, C and D each within 1.5 minutes of the previous one: A leaves the count
        /// at 0, B makes it 1, C makes it 2, and D makes it 3 and returns the stop message.
        /// </summary>
        private static string ValidaSefazContinuaProcessamento()
        {
            iquantFalhaSefaz++;
            // dultimaFalhaSefaz still holds the previous failure here (it is set to now at the
            // end), so a third counted failure within 1.5 minutes of the previous one sets
            // bFinalizaProcSefaz, and one more than 1.5 minutes after it resets the count.
            if (iquantFalhaSefaz >= 3)
            {
                if (dultimaFalhaSefaz > DateTime.Now.AddMinutes(-1.5))
                {
                    bFinalizaProcSefaz = true;
                    iquantFalhaSefaz = 0;
                    // This is the only non-empty return. The counter is reset here, so the next
                    // failure starts a new count.
                    return "Encerrar SEFAZ sem comunicação";
                }
            }
            if (dultimaFalhaSefaz < DateTime.Now.AddMinutes(-1.5))
            {
                bFinalizaProcSefaz = false;
                iquantFalhaSefaz = 0;
            }
            dultimaFalhaSefaz = DateTime.Now;
            return "";
        }

        #region Enviar XMLs para o GED 
        /// <summary>
        /// Lists the base tables of the current database whose names match 'wslinear%arqs', in name
        /// order. For each table it sends every row with idGED = 0 and status_arq 1, 2 or 4. Any
        /// exception ends the whole run and is written to the log file.
        /// </summary>
        public static void Enviar_XMLs_GED()
        {
            try
            {
                int contagem = 0;
                string spath;
                string sFileNamefull = "";
                string tabela;
                Util.CriarLog("Enviar XML pendentes para RenneTra", "MonitorNFCe", "Enviar_XMLs_GED");
                DataTable dt1 = ExecutaQueryDT("SELECT table_name, engine FROM information_schema.tables WHERE table_type = 'BASE TABLE' AND table_schema = '" + Ini.NomeBanco + "' AND TABLE_NAME LIKE 'wslinear%arqs' ORDER BY table_name ASC");
                clsGED ged = new clsGED();
                object retornoGED = null;
                foreach (DataRow r1 in dt1.Rows)
                {
                    tabela = r1["table_name"].ToString();
                    Util.CriarLog("Enviar XML pendentes para RenneTra: Avaliar tabela " + tabela, "MonitorNFCe", "Enviar_XMLs_GED");
                    // The idGED = 0 filter is what makes a row pending. Rows marked -999 below no
                    // longer match, so a missing file is not looked for again on the next run.
                    DataTable dt = ExecutaQueryDT("select '1'='1' as statuslogcfe, ws.id, ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, ws.nfedevol, ws.statusged, ws.cod_mod  from " + tabela + " ws where ws.idGEd = 0 AND ws.status_arq IN (1,2,4) order by ws.id");
                    if (dt.Rows.Count > 0)
                    {
                        // Only tables that have pending rows are counted. When a third such table
                        // is reached the loop breaks, so each run handles at most two tables.
                        contagem++;
                        if ((contagem > 2))
                        {
                            break;
                        }

                        Util.CriarLog("Enviar XML pendentes para RenneTra: Controle de execução " + contagem.ToString("000"), "MonitorNFCe", "Enviar_XMLs_GED");
                        foreach (DataRow r in dt.Rows)
                        {
                            // tipo_arq 0 to 3 selects the authorized XML. This check and the
                            // status_arq checks below are independent, so one row with status_arq
                            // 2 can send both its authorized file and its cancellation file.
                            if (Convert.ToInt32(r["tipo_arq"]) == 0
                                || Convert.ToInt32(r["tipo_arq"]) == 1
                                || Convert.ToInt32(r["tipo_arq"]) == 2
                                || Convert.ToInt32(r["tipo_arq"]) == 3)
                            {
                                // Folder layout is NFCe\MM-yyyy\Dia-dd\Filial-NN under the base
                                // directory. For example, day 3 gives "Dia-03" and store 7 gives
                                // "Filial-07".
                                spath = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(r["data"]).ToString("MM-yyyy") + @"\Dia-" + Convert.ToDateTime(r["data"]).ToString("dd") + @"\Filial-" + Convert.ToInt32(r["loja"]).ToString("00");
                                // The register number is padded to three digits as the extension,
                                // so register 5 gives "...-procNFe.xml.005".
                                sFileNamefull = "NFe" + r["chaveNfe"].ToString() + "-procNFe.xml." + Convert.ToInt32(r["caixa"]).ToString("000");
                                if (File.Exists(spath + @"\" + sFileNamefull))
                                {
                                    XmlDocument arqND = new XmlDocument();
                                    string conteudoXml;

                                    arqND.Load(spath + @"\" + sFileNamefull);
                                    conteudoXml = arqND.InnerXml;
                                    // Only the authorized XML is sent with true and its access
                                    // key; the cancellation and inutilization sends pass false and
                                    // an empty key.
                                    ged.GED_ProcessarEnvio(sFileNamefull, conteudoXml, Convert.ToInt32(r["Loja"]), ref retornoGED, true, r["chaveNfe"].ToString(), spath + @"\" + sFileNamefull);
                                }
                                else
                                {
                                    Util.CriarLog("Enviar XML pendentes para RenneTra: Arquivo " + spath + @"\" + sFileNamefull + "não localizado.", "MonitorNFCe", "Enviar_XMLs_GED");
                                    // Sets idGed to -999 so the row leaves the idGED = 0
                                    // selection.
                                    ExecutaQuery("update " + tabela + " set idGed = -999 where id = '" + r["id"].ToString() + "'");
                                }
                            }
                            // A cancelled note (status_arq 2) also has a cancellation file, in the
                            // Cancelamentos subfolder of the same day and store folder.
                            if (Convert.ToInt32(r["status_arq"]) == 2)
                            {
                                spath = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(r["data"]).ToString("MM-yyyy") + @"\Dia-" + Convert.ToDateTime(r["data"]).ToString("dd") + @"\Filial-" + Convert.ToInt32(r["loja"]).ToString("00");
                                spath = spath + @"\Cancelamentos";
                                sFileNamefull = "NFe" + r["chaveNfe"].ToString() + "-CancNFe.xml." + Convert.ToInt32(r["caixa"]).ToString("000");
                                if (File.Exists(spath + @"\" + sFileNamefull))
                                {
                                    XmlDocument arqND = new XmlDocument();
                                    string conteudoXml;

                                    arqND.Load(spath + @"\" + sFileNamefull);
                                    conteudoXml = arqND.InnerXml;
                                    ged.GED_ProcessarEnvio(sFileNamefull, conteudoXml, Convert.ToInt32(r["Loja"]), ref retornoGED, false, "", spath + @"\" + sFileNamefull);
                                }
                                else
                                {
                                    Util.CriarLog("Enviar XML pendentes para RenneTra: Arquivo " + spath + @"\" + sFileNamefull + "não localizado.", "MonitorNFCe", "Enviar_XMLs_GED");
                                    ExecutaQuery("update " + tabela + " set idGed = -999 where id = '" + r["id"].ToString() + "'");
                                }
                            }
                            // An inutilization (status_arq 4) is named by wsNProt_trans instead of
                            // the access key and is stored under Inutilizados.
                            if (Convert.ToInt32(r["status_arq"]) == 4)
                            {
                                spath = clsGeralBM.RetornaDiretorioBase() + @"NFCe\" + Convert.ToDateTime(r["data"]).ToString("MM-yyyy") + @"\Dia-" + Convert.ToDateTime(r["data"]).ToString("dd") + @"\Filial-" + Convert.ToInt32(r["loja"]).ToString("00");
                                spath = spath + @"\Inutilizados";
                                sFileNamefull = "NFe" + r["wsNProt_trans"].ToString() + "-InutNFe.xml." + Convert.ToInt32(r["caixa"]).ToString("000");
                                if (File.Exists(spath + @"\" + sFileNamefull))
                                {
                                    XmlDocument arqND = new XmlDocument();
                                    string conteudoXml;

                                    arqND.Load(spath + @"\" + sFileNamefull);
                                    conteudoXml = arqND.InnerXml;
                                    ged.GED_ProcessarEnvio(sFileNamefull, conteudoXml, Convert.ToInt32(r["Loja"]), ref retornoGED, false, "", spath + @"\" + sFileNamefull);
                                }
                                else
                                {
                                    Util.CriarLog("Enviar XML pendentes para RenneTra: Arquivo " + spath + @"\" + sFileNamefull + "não localizado.", "MonitorNFCe", "Enviar_XMLs_GED");
                                    ExecutaQuery("update " + tabela + " set idGed = -999 where id = '" + r["id"].ToString() + "'");
                                }
                            }

                            // Pauses three seconds after every row, whether or not anything was
                            // sent, so a table with N rows takes at least 3N seconds.
                            Thread.Sleep(3000);
                        }
                    }
                    else
                    {
                        Util.CriarLog("Enviar XML pendentes para RenneTra(" + tabela + ") Não existem registros a serem enviados", "MonitorNFCe", "Enviar_XMLs_GED");
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "Enviar_XMLs_GED", isLogEmArquivo: true);
            }
        }

        /// <summary>
        /// Starts Enviar_XMLs_GED on a new background thread with the lowest priority, unless
        /// bTrExecEnvioGED reports a send in progress. Returns true both when a thread is started
        /// and when one is already reported running. Returns false only when starting the thread
        /// throws.
        /// </summary>
        public static bool WsEnviar_XMLs_GED()
        {
            bool wEnviarxmlGED_result = false;
            try
            {
                if (bTrExecEnvioGED == false)
                {

                    if (tEnvioGed != null)
                    {
                        // A previous thread object, if any, is aborted before the field is
                        // replaced by the new thread.
                        tEnvioGed.Abort();
                    }

                    tEnvioGed = new Thread(Enviar_XMLs_GED);
                    // As a background thread it does not keep the process alive on shutdown.
                    tEnvioGed.IsBackground = true;
                    tEnvioGed.Priority = ThreadPriority.Lowest;
                    tEnvioGed.Start();
                }
                else
                {
                    Util.CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WsEnviar_XMLs_GED");
                }
                wEnviarxmlGED_result = true;
            }
            catch (Exception ex)
            {
                Util.CriarLog(ex.Message, "MonitorNFCe", "WsEnviar_XMLs_GED", isLogEmArquivo: true);
                wEnviarxmlGED_result = false;
            }
            return wEnviarxmlGED_result;
        }
        #endregion
        /// <summary>
        /// Makes sure the contingency, pending and NFCe\PendenteProcessamento folders exist, with
        /// one LJnnn subfolder per company. Company codes that are not integers get no subfolder;
        /// code "7" gives "LJ007". An exception is logged and stops the remaining folders from
        /// being created.
        /// </summary>
        public static void VerificarConfiguracoes()
        {
            try
            {
                ArquivoIni arqN = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
                string sPath = "";
                int txt;

                txt = 1;
                Util.GetPathPastaCONT();
                Util.GetPathPastaPEND();
                sPath = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento";
                if (!Directory.Exists(sPath))
                {
                    Directory.CreateDirectory(sPath);
                }

                //Cria a pasta para cada Filial Cadastrada
                foreach (Empresa empF in Empresa.Todos(0))
                {
                    if (int.TryParse(empF.Emp_Codigo, out txt))
                    {
                        if (!Directory.Exists(sPath + @"\LJ" + txt.ToString("000")))
                        {
                            Directory.CreateDirectory(sPath + @"\LJ" + txt.ToString("000"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "VerificarConfiguracoes");
            }
        }

        /// <summary>
        /// For each item in the JSON list, rebuilds the contingency XML from the MySQL log into the
        /// Temp folder. It then converts that XML into a pending-emission XML in the store's
        /// pending folder. Any exception inside the loop ends the rest of the batch and is only
        /// logged. The data dictionary is not used here.
        /// </summary>
        public static void Recriar_XMLPendente_Faltante_Lote(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            string vpath = "";
            // This read happens before the try, so a non-numeric parameter throws to the caller.
            int iAmbiente_NFCe = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N", ""));
            clsRecriar recriar = new clsRecriar();
            infNFe infnfe;
            // One XmlDocument is shared across iterations; it is replaced with the serialized
            // result at each conversion and then reloaded on the next item.
            XmlDocument xml = new XmlDocument();
            object RetornoObject = null;
            string xErro = "";
            try
            {
                Util.ValidaPath(clsGeralBM.RetornaDiretorioBase() + "Temp");
                ListadeChaves Chaves = JsonConvert.DeserializeObject<ListadeChaves>(Consulta.ParametroConsulta.ToString());
                foreach (InfoChavesNFCe it in Chaves.Lista)
                {
                    string chave = it.ChaveNFe_Cont;
                    string pastaTemp = clsGeralBM.RetornaDiretorioBase() + "Temp";
                    vpath = pastaTemp + "\\NFe" + chave + "-ContOff.xml." + it.Caixa.ToString("000");
                    // The key comes from the JSON input. If the built file name resolves outside
                    // Temp, for example because the key contains "..\", the item is logged and
                    // skipped.
                    if (!CaminhoDentroDaPasta(pastaTemp, vpath))
                    {
                        Util.CriarLog("Chave inválida para recriar XML: " + chave, "MonitorNFCe", "Recriar_XMLPendente_Faltante_Lote");
                        continue;
                    }
                    // The key is passed by reference, so the call may change it. vpath is the file
                    // the rebuilt XML is written to, and only a true result continues the
                    // conversion.
                    if (recriar.RecriarXMLMYSQL_LOGCFe(ref chave, ref RetornoObject, ref xErro
                           , it.Filial.ToString()                   //filial
                           , it.Caixa.ToString()                   //caixa
                           , it.Serie.ToString()                          //serie
                           , it.Num_NFCe_Cont.ToString()                      //cupom
                           , it.NRV.ToString()                      //rv
                           , false                                            //Cancelamento
                           , it.Data_Formatada                         //DataI
                           , it.Data_Formatada                         //DataF
                           , "4.00"                                //versão do XML
                           , iAmbiente_NFCe, vpath) == true)
                    {
                        xml.Load(vpath);
                        // Only the inner content of the first infNFe element is kept and
                        // re-wrapped in a bare tag. That drops the original Id and versao
                        // attributes, which is why they are set again below.
                        string xmlT = xml.GetElementsByTagName("infNFe").Item(0).InnerXml;
                        xmlT = "<infNFe>" + xmlT + "</infNFe>";
                        // Removes the NFe namespace declaration that the inner elements carry
                        // before the text is deserialized into infNFe.
                        xmlT = xmlT.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "");
                        infnfe = FuncoesNFe.DeserializarNFe<infNFe>(xmlT);
                        // The note is re-identified with the pending key and number and set to
                        // normal emission, turning the contingency note into a pending one.
                        infnfe.Id = "NFe" + it.ChaveNFe_Pend;
                        infnfe.versao = "4.00";
                        infnfe.ide.nNF = it.Num_NFCe_Pend.ToString();
                        infnfe.ide.tpEmis = "1"; // Emissão em modo normal
                        xml = FuncoesNFe.Serializar(infnfe);

                        //Excluindo o arquivo da venda convertida para enviesa-lo
                        //na pasta pendente
                        File.Delete(vpath);
                        // The pending folder is per store, so store 7 gives "LJ007". The temp file
                        // has already been deleted at this point, so a failed path check leaves
                        // nothing on disk for that item.
                        string pastaPend = Util.GetPathPastaPEND() + "\\LJ" + it.Filial.ToString("000");
                        Util.ValidaPath(pastaPend);
                        vpath = pastaPend + "\\NFe" + it.ChaveNFe_Pend + "-Pendente.xml." + it.Caixa.ToString("000");
                        if (!CaminhoDentroDaPasta(pastaPend, vpath))
                        {
                            Util.CriarLog("Chave inválida para gravar XML pendente: " + it.ChaveNFe_Pend, "MonitorNFCe", "Recriar_XMLPendente_Faltante_Lote");
                            continue;
                        }
                        // Strips the XML declaration and wraps the serialized infNFe in an NFe
                        // root before saving.
                        string strXML = "<NFe>" + Util.RemoveXMLDeclaration(xml.InnerXml) + "</NFe>";
                        Util.SalvarXML(strXML, vpath);
                    }
                }
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao Recriar XML: " + e.Message + " / " + e.StackTrace, "MonitorNFCe", "Recriar_XMLPendente_Faltante_Lote");
            }
        }

        /// <summary>
        /// Handles a batch of inutilized number ranges in one of two modes. When Consulta has valid
        /// start and end dates, the ranges are loaded into a temporary table. Log records of
        /// inutilized numbers whose date differs from the range date are then deleted month by
        /// month. Otherwise each range is recreated through SefazService and saved as XML. Progress
        /// is tracked in wslinear_processamento_dados row 2: set to 2 at start, to 1 with the item
        /// count at the end, and back to 2 with the error text on failure.
        /// </summary>
        public static void Recriar_XMLInutilizado_Faltante_Lote(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            #region Variáveis

            string sDiretorio = "";
            string retorno = "";
            object Response = null;
            string sPath = "";
            string tabLog = "";
            // This read happens before the try, so a non-numeric parameter throws to the caller
            // without updating the progress row.
            short iTipoAmbiente = Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N", ""));
            clsNFCe cNFCe = new clsNFCe(new SefazService(iTipoAmbiente, 65));
            Empresa empf = new Empresa();
            ProcessamentosNFCe wsProc = new ProcessamentosNFCe();
            string strSQL = "";
            string tabtemp = "";
            DateTime DataIIni = DateTime.Now;
            DateTime DataFFim = DateTime.Now;
            DateTime DataIni = DateTime.Now;
            int mesesPeriodo = 0;
            int iCaixa = 0;
            long iQuantRegistros = 0;

            #endregion
            try
            {
                //Limpando tabela 
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = 2, processamento_qtdregistros = 0, processamento_erro = '' where processamento_id = 2");

                //Cria a tabela temporário do periodo inutilizados 
                if (clsGeral.IsDate(Consulta.dataInicio) && clsGeral.IsDate(Consulta.dataFim))
                {
                    // Dropping the table first ensures no ranges from an earlier run remain.
                    tabtemp = wsProc.TabelaTemporaria("RecriarXMLInut_temp");
                    strSQL = @"drop table if exists " + tabtemp;
                    ExecutaQuery(strSQL);

                    strSQL = @"CREATE TABLE IF NOT EXISTS " + tabtemp + @" (serie int(3) not null default 0, ";
                    strSQL = strSQL + "num_nfceINI int(9) not null default 0, num_nfceFIM int(9) not null default 0, ";
                    strSQL = strSQL + @"data DATE default null, primary key(serie, num_nfceINI, num_nfceFIM)) engine=" + Ini.Engine;
                    ExecutaQuery(strSQL);
                    Util.CriarIndex(tabtemp, "serie,num_nfceINI,num_nfceFIM", "idx_temp01");

                    DataIIni = Convert.ToDateTime(Consulta.dataInicio);
                    DataFFim = Convert.ToDateTime(Consulta.dataFim);

                    // The loop below runs one more time than this value, starting at the start
                    // date's month. If TotalMonths returns 2, three monthly log tables are read.
                    mesesPeriodo = Math.Abs(DataIIni.TotalMonths(DataFFim));
                    DataIni = DataIIni;
                }

                Util.ValidaPath(clsGeralBM.RetornaDiretorioBase() + "Temp");
                ListadeInut Inutilizacao = JsonConvert.DeserializeObject<ListadeInut>(Consulta.ParametroConsulta.ToString());
                empf = Empresa.LocalizarPorCodigo(Convert.ToInt32(Consulta.Loja));

                //Consultar na SEFAZ e regravar XML que não existe
                if (sPath == "")
                {
                    sPath = clsGeralBM.RetornaDiretorioBase() + "Recriar_Inut" + DateTime.Now.ToString("yyyyMMdd HHmmss");
                }
                Util.ValidaPath(sPath);

                string strAmbiente = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, Convert.ToInt32(Consulta.Loja));
                string strTimeOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, Convert.ToInt32(Consulta.Loja));
                cNFCe.TipoAmbiente = strAmbiente;
                cNFCe.TimeOutTransmissao = strTimeOut;
                // The service uses the store's own ambient parameter; a non-numeric value makes
                // Int16.Parse throw into the catch.
                SefazService serv = new SefazService(Int16.Parse(strAmbiente), 65);
                foreach (InfoInutNFCe it in Inutilizacao.Lista)
                {
                    // sPath is not reset inside the loop, so after one "GED" item all later items
                    // also save into the store's PendenteEnvioGED folder.
                    if (it.TipoPath == "GED")
                    {
                        sPath = clsGeralBM.RetornaDiretorioBase() + @"NFCe\PendenteEnvioGED\LJ" + int.Parse(empf.Emp_Codigo).ToString("000");
                    }

                    //Se existir a tabela temporária do periodo, verificar se localiza os resgistros em log por mês
                    if (!string.IsNullOrEmpty(tabtemp))
                    {
                        // Stores serie, first number, last number and the inutilization date, or
                        // null when the date is not valid.
                        strSQL = @"insert into " + tabtemp + " values("
                            + Convert.ToInt32(it.Serie) + ",";
                        strSQL = strSQL + it.Num_NFCe_Ini + "," + it.Num_NFCe_Fim + ",";                         
                        if (clsGeral.IsDate(it.Data_Inut))
                        {
                            strSQL = strSQL + "'" + Convert.ToDateTime(it.Data_Inut).ToString("yyyy-MM-dd") + "'";
                        }
                        else
                        {
                            strSQL = strSQL + "null";
                        }
                        strSQL = strSQL + ")";
                        ExecutaQuery(strSQL);
                    }
                    else
                    {
                        // The register suffix is added only when SerieCaixa is set and a register
                        // is found.
                        sDiretorio = sPath + @"\NFe" + it.nProtocolo + "InutNFe.xml";
                        //Verificar o caixa pela serie e periodo
                        if (Consulta.SerieCaixa == true)
                        {
                            // Looks up the register whose cadecf_faixa range holds the first or
                            // last number. For example, numbers 100 to 105 inside range 1 to 500
                            // of register 3 give the suffix ".003".
                            strSQL = @"filial = " + Convert.ToInt32(empf.Emp_Codigo).ToString() + " and serie = " + Convert.ToInt32(it.Serie) + " and ";
                            strSQL = strSQL + @"((" + it.Num_NFCe_Ini + " between inicial and final) ";
                            strSQL = strSQL + @"or (" + it.Num_NFCe_Fim + @" between inicial and final))";

                            iCaixa = Convert.ToInt32(DBHelper.LerNome("cadecf_faixa", strSQL, "caixa", "N", ""));
                            if (iCaixa > 0)
                            {
                                sDiretorio = sDiretorio + "." + iCaixa.ToString("000");
                            }
                        }
                        // A protocol that resolves outside sPath is logged and nothing is saved,
                        // but the item is still counted below.
                        if (!CaminhoDentroDaPasta(sPath, sDiretorio))
                        {
                            Util.CriarLog("Protocolo inválido para recriar XML: " + it.nProtocolo, "MonitorNFCe", "Recriar_XMLInutilizado_Faltante_Lote");
                        }
                        else if (serv.wsInutNFCe_Recriar(empf, it.Serie, it.Ano, it.Num_NFCe_Ini.ToString(), it.Num_NFCe_Fim.ToString(), it.nProtocolo, it.Data_Inut, ref retorno, ref Response) == true)
                        {
                            Util.SalvarXML(retorno, sDiretorio);
                        }
                    }
                    // Counts every item, whether it was saved, inserted or skipped.
                    iQuantRegistros++;
                }

                //Se existir a tabela temporária do periodo, verificar se tem registro em mês errado 
                if (!string.IsNullOrEmpty(tabtemp))
                {
                    for (int i = 0; i <= mesesPeriodo; i++)
                    {
                        DataIni = DataIIni.AddMonths(i);
                        // The monthly log table name is "log", the store code padded to three
                        // digits, "cfe", then two-digit year and two-digit month; store 7 gives
                        // "log007cfe" followed by yyMM.
                        tabLog = "log" + Convert.ToInt32(empf.Emp_Codigo).ToString("000") + "cfe" + DataIni.ToString("yy") + DataIni.ToString("MM");
                        // Selects log rows with cod_sit '05' whose number equals the first number
                        // of a stored range for the same serie. The data column returns that
                        // range's inutilization date.
                        strSQL = @"select lc.dt_doc, lc.caixa, lc.serie, lc.num_cfe, ";
                        strSQL = strSQL + @"(select data from " + tabtemp + " lct ";
                        strSQL = strSQL + @"where lct.serie = lc.serie ";
                        strSQL = strSQL + @"and lc.num_cfe between lct.num_nfceINI and lct.num_nfceFIM) as data ";
                        strSQL = strSQL + @"from " + tabLog + " lc ";
                        strSQL = strSQL + @"where lc.cod_sit = '05' and lc.num_cfe in (select lct.num_nfceINI from " + tabtemp + " lct ";
                        strSQL = strSQL + @"where lct.serie = lc.serie ";
                        strSQL = strSQL + @"and lc.num_cfe between lct.num_nfceINI and lct.num_nfceFIM)";
                        DataTable DT = BaseModel.ExecutaQueryDT(strSQL);
                        if ((DT != null) && (DT.Rows.Count > 0))
                        {
                            foreach (DataRow dr in DT.Rows)
                            {
                                // Deletes only when the range has a date and it falls on a
                                // different day than the log's dt_doc; rows whose range date is
                                // null are kept.
                                if (dr["data"] != DBNull.Value && Convert.ToDateTime(dr["data"]).ToString("yyyy-MM-dd") != Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd"))
                                {
                                    strSQL = @"delete from " + tabLog + " ";
                                    strSQL = strSQL + @"where dt_doc = '" + Convert.ToDateTime(dr["dt_doc"]).ToString("yyyy-MM-dd") + @"' and ";
                                    strSQL = strSQL + @"caixa = " + dr["caixa"] + " and serie = " + dr["serie"] + " ";
                                    strSQL = strSQL + @"and num_cfe = " + dr["num_cfe"];
                                    BaseModel.ExecutaQuery(strSQL);
                                    Util.CriarLog("Removido registro inutilizado gravado em mês incorreto, csql: " + strSQL, "MonitorNFCe", "Recriar_XMLInutilizado_Faltante_Lote");
                                }
                            }
                            DT.Dispose();
                        }
                    }
                    // Removes the temporary table once every month has been checked.
                    strSQL = @"drop table if exists " + tabtemp;
                    BaseModel.ExecutaQuery(strSQL);
                }

                // Marks the process finished (1) with the number of items handled.
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = 1, processamento_qtdregistros = " + iQuantRegistros.ToString() + " where processamento_id = 2");

            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao Recriar XML: " + e.Message + " / " + e.StackTrace, "MonitorNFCe", "Recriar_XMLPendente_Faltante_Lote");
                if (!string.IsNullOrEmpty(tabtemp))
                {
                    strSQL = @"drop table if exists " + tabtemp;
                    BaseModel.ExecutaQuery(strSQL);
                }
                // Backslashes and single quotes are doubled so the message can sit inside the SQL
                // string literal of the update below.
                string sErro = (e.Message + " / " + e.StackTrace).Replace("\\", "\\\\").Replace("'", "''");
                BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_executado = 2, processamento_erro = '" + sErro + "', processamento_qtdregistros = " + iQuantRegistros.ToString() + " where processamento_id = 2");
            }
        }
    }
}
