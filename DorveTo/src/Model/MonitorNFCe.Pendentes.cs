/*
 * Handles pending NFC-e work for the monitor: it repairs a lookup table, removes pending files
 * whose key is already in the coupon table, and re-checks recently authorized pending records
 * against the tax service. It also rebuilds GED files and sends them from per-store folders on a
 * background thread. The GED path runs in order: ExportaXMLPendenteGED writes XML files into
 * "PendenteEnvioGED\LJnnn", and WSProcessarPendGED then starts TrProcessarGEDPendente, which reads
 * those same folders. The static flag bTrExecGED is shared between the thread and its starter, so
 * only one GED thread is started while a pass is running. Most methods catch their own exceptions,
 * log them and return a plain result instead of throwing.
 */
using VelleTo;
using TaltaBex;
using System;
using System.Collections.Generic;
using System.Data;
using System.Dynamic;
using System.IO;
using System.Threading;
using System.Xml;
using DorveTo.Model.Processamentos;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;
using EvneNex.Services;

namespace DorveTo.Model
{
    public partial class MonitorNFCe : BaseModel
    {
        /// <summary>
        /// Can run on every start. The column is added only when INFORMATION_SCHEMA reports a count
        /// of zero, and the update sets the same flag on the same rejection codes each time, so a
        /// second run changes nothing.
        /// </summary>
        public static void ValidarColunaTabela_ErrosHumanizados()
        {
            try
            {
                DataTable dt = new DataTable();
                // COUNT(*) always returns one row, so the row check below only guards against an
                // empty DataTable coming back from ExecutaQueryDT.
                dt = ExecutaQueryDT(@"select count(*) as existe_coluna from INFORMATION_SCHEMA.COLUMNS where table_name = 'erros_humanizados_tipo_nfce' and column_name = 'consumo_indevido'");
                if (dt.Rows.Count > 0)
                {
                    if (Convert.ToInt32(dt.Rows[0]["existe_coluna"]) == 0)
                    {
                        ExecutaQueryDT(@"ALTER TABLE erros_humanizados_tipo_nfce ADD COLUMN consumo_indevido INT(1) NOT NULL DEFAULT 0");
                    }
                }
                // Runs even when the column already existed, so the listed rejection codes are
                // marked again on each call. Rows with codes outside the list keep the default 0
                // from the ALTER or whatever value they already had.
                ExecutaQueryDT(@"update erros_humanizados_tipo_nfce set consumo_indevido = 1 where rejeicao in (204, 208, 237, 291, 483, 539, 629, 778, 865, 866, 869, 878, 965, 382, 383, 386, 591, 610, 611, 704, 725, 750, 884, 963)");
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "ValidarColunaTabela_ErrosHumanizados", false, true, false, false);
            }
        }

        /// <summary>
        /// Returns true when at least one row in fa7_cupom has this store and this key. A null key
        /// is treated as an empty string. Any exception gives false without a log entry, so callers
        /// cannot tell "not found" from "query failed".
        /// </summary>
        public static bool Validar_NFCe_Com_Nota_Devulucao(int nLojaNFCe, string ChaveNFCe)
        {
            try
            {
                bool bExisteChaveNota = false;
                // Doubles backslashes first and then single quotes, so the key can sit inside the
                // quoted SQL literal below. Doing the quotes first would double the backslashes
                // added by the second step.
                string strChaveSegura = (ChaveNFCe ?? "").Replace("\\", "\\\\").Replace("'", "''");
                DataTable dt = new DataTable();
                dt = ExecutaQueryDT("select chv_cfe from fa7_cupom where fa7_empresa = " + nLojaNFCe + " and chv_cfe = '" + strChaveSegura + "'");
                // Only the presence of a row matters, so the loop stops at the first one.
                foreach (DataRow item in dt.Rows)
                {
                    bExisteChaveNota = true;
                    break;
                }
                return bExisteChaveNota;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns true once every matching file has been checked. If any file throws, for example
        /// a name too short for the key slice, the loop stops at that file, the error is logged and
        /// false is returned, and the files after it are not examined.
        /// </summary>
        public static bool Remover_NFCe_Pendente_Devolvida(string Path, string FiltroArquivos, int LojaNFCe)
        {
            try
            {
                string strChaveNFCe = "";
                DirectoryInfo diretorio = new DirectoryInfo(Path);
                foreach (FileInfo arquivo in diretorio.GetFiles(FiltroArquivos))
                {
                    // Takes the 44-character access key that follows a three-character prefix. A
                    // name like "NFe" + key + "-Pendente.xml.001", the pattern built in
                    // VerificarPendenteChave, gives exactly the key.
                    strChaveNFCe = arquivo.Name.Substring(3, 44);

                    if (Validar_NFCe_Com_Nota_Devulucao(LojaNFCe, strChaveNFCe))
                    {
                        File.Delete(arquivo.FullName);
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "Remover_NFCe_Pendente_Devolvida", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// Método que analisa, corrige dados e lança as pendências contingências
        /// </summary>
        public static void TrProcessarContPendBancoDados()
        {
            try
            {
                // One ProcessamentoDados is reused for all stores. Loja and datames are
                // overwritten on each pass, and the table name set once below applies to every
                // store.
                ProcessamentoDados parProcessarDados = new ProcessamentoDados(); ;

                // "MMyy" puts the month and then the two-digit year between "wslinear" and
                // "_arqs", so only the current month's file table is used.
                parProcessarDados.TabelaWSLinearArqs = "wslinear" + Convert.ToDateTime(DateTime.Now).ToString("MMyy") + "_arqs";

                // Returns without logging when no company is found.
                List<Empresa> lstEmpresa = Empresa.Todos(0);
                if (lstEmpresa == null || lstEmpresa.Count <= 0)
                {
                    return;
                }
                foreach (Empresa emp in lstEmpresa)
                {
                    parProcessarDados.Loja = Convert.ToInt32(emp.Emp_Codigo);
                    parProcessarDados.datames = Convert.ToDateTime(DateTime.Today);
                    // Stores whose current month has a fiscal closing are logged and skipped. The
                    // other stores are still processed.
                    if (Util.PossuiFechamentoFiscal(parProcessarDados.Loja, parProcessarDados.datames, false))
                    {
                        Util.CriarLog("Período com Fechamento Fiscal. Para que a rotina possa ser executada é necessário que reabra o período Fiscal no DorvaTro", "MonitorNFCe", "TrProcessarContPendBancoDados", false, false, false, false);
                        Util.CriarLog("Fim do Processamento Manutencao Registros - Loja: " + parProcessarDados.Loja + " / Mês: " + parProcessarDados.datames.ToString("MM/yyyy"), "MonitorNFCe", "TrProcessarContPendBancoDados", true, false, false, false);
                        continue;
                    }
                    else
                    {
                        ContPendNaoTransmitido contPendNaoTransmitido = new ContPendNaoTransmitido();
                        contPendNaoTransmitido.Executar(parProcessarDados);
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro processamento Cont/Pend: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarContPendBancoDados", false, true, false, false);
            }
        }

        /// <summary>
        /// Looks back qtdHoras_CancSubst hours from now for records with tipo_arq 3, status_arq 1
        /// and NFeDevol 0. Each one is logged and passed to VerificarPendenteChave with layout
        /// "4.00".
        /// </summary>
        public static void TrProcessarPendetesAutorizados(int qtdHoras_CancSubst)
        {
            try
            {
                DataTable dt = new DataTable();

                string StrSQL_Tabela_Principal = "";
                string StrSQL_Tabela_Anterior = "";
                string StrSQL_Unido = "";

                DateTime dtiFim = DateTime.Now;
                // The hour count is made negative to move back in time. For example, 48 hours
                // asked on the first day of a month puts dtiInicio in the previous month, so the
                // two "yyyy-MM" strings differ.
                DateTime dtiInicio = dtiFim.AddHours(qtdHoras_CancSubst * -1);
                string MesAnoAtual = dtiFim.ToString("yyyy-MM");
                string MesAnterior = dtiInicio.ToString("yyyy-MM");
                // Monthly tables mean a window that crosses a month boundary must read two tables.
                // The union branch filters the earlier table from dtiInicio onward and reads the
                // current month's table with no date filter.
                if (MesAnoAtual != MesAnterior)
                {
                    StrSQL_Tabela_Principal = "wslinear" + Convert.ToDateTime(dtiFim).ToString("MMyy") + "_arqs";
                    StrSQL_Tabela_Anterior = "wslinear" + Convert.ToDateTime(dtiInicio).ToString("MMyy") + "_arqs";

                    StrSQL_Unido = "Select * from ( ";
                    StrSQL_Unido += "(select data, caixa,loja,serie,num_nfce,chavenfe from " + StrSQL_Tabela_Principal + " as ws1 where ws1.tipo_arq = 3 and ws1.status_arq = 1 and ws1.NFeDevol = 0) ";
                    StrSQL_Unido += "Union All ";
                    StrSQL_Unido += "(select data, caixa,loja,serie,num_nfce,chavenfe from " + StrSQL_Tabela_Anterior + " as ws2 where ws2.data >= '" + dtiInicio.ToString("yyyy-MM-dd") + "' and ws2.tipo_arq = 3 and ws2.status_arq = 1 and ws2.NFeDevol = 0)) as JuntarWS";
                }
                else
                {
                    StrSQL_Tabela_Principal = "wslinear" + Convert.ToDateTime(dtiFim).ToString("MMyy") + "_arqs";

                    // When both ends fall in the same month, one table is read, bounded on both
                    // sides by the calendar dates of dtiInicio and dtiFim.
                    StrSQL_Unido = "select data, caixa,loja,serie,num_nfce,chavenfe from " + StrSQL_Tabela_Principal;
                    StrSQL_Unido += " as ws2 where (ws2.data <= '" + dtiFim.ToString("yyyy-MM-dd") + "' and ws2.data >='" + dtiInicio.ToString("yyyy-MM-dd") + "')";
                    StrSQL_Unido += "and ws2.tipo_arq = 3 and ws2.status_arq = 1 and ws2.NFeDevol = 0";
                }

                dt = ExecutaQueryDT(StrSQL_Unido);

                // Each record is checked on its own. A failure inside VerificarPendenteChave is
                // caught there and returns false, so one bad key does not stop the rest.
                foreach (DataRow item in dt.Rows)
                {
                    Util.CriarLog("Cancelar NFCe PENDENTE AUTORIZADA (" + item["chavenfe"].ToString() + ")", "", "", false, false, false, false);
                    VerificarPendenteChave(Convert.ToInt32(item["caixa"]), Convert.ToInt32(item["loja"]), Convert.ToInt32(item["serie"]), Convert.ToInt64(item["num_nfce"]), item["chavenfe"].ToString(), "4.00");
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarPendetesAutorizados", false, true, false, false);
            }
        }

        /// <summary>
        /// Thread body started by WSProcessarPendGED with a Dictionary holding "bExecPendGED".
        /// Reading that key fails if any other object is passed, and the outer catch then only logs
        /// the error.
        /// </summary>
        public static void TrProcessarGEDPendente(dynamic dados)
        {
            try
            {
                string PastaGED = "";
                string conteudo = "";
                int loja = 0, iCaixa = 0;

                string pathSaida = "";
                XmlDocument wsXML = new XmlDocument();
                bool boolExec = dados["bExecPendGED"];

                object ocExec = null;

                // Same base folder that ExportaXMLPendenteGED fills. It is created if missing so
                // the directory scan below does not fail on a fresh install.
                PastaGED = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteEnvioGED";

                if (!Directory.Exists(PastaGED))
                {
                    Directory.CreateDirectory(PastaGED);
                }

                DirectoryInfo diPendGED = new DirectoryInfo(PastaGED);
                DirectoryInfo[] diaPendGED = diPendGED.GetDirectories();

                Util.CriarLog("Processamento de ProcessarGEDPendente iniciado", "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);

                foreach (DirectoryInfo dirGED in diaPendGED)
                {
                    try
                    {
                        // Set again for each store folder, so WSProcessarPendGED sees a pass in
                        // progress. It is cleared after all folders, or early when a store is not
                        // found.
                        bTrExecGED = true;
                        Util.CriarLog("Enviar XML pendentes para RenneTra", "MonitorNFCe", "Enviar_XMLs_GED", false, false, false, false, TipoLog.GED);

                        Empresa emprgedPend = new Empresa();

                        //numero da loja
                        if (!int.TryParse(dirGED.Name.Substring(2), out loja))
                        {
                            Util.CriarLog("Loja do Diretório inválido: " + dirGED.Name, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                            continue;
                        }
                        //localizar no banco de dados pela loja
                        emprgedPend = (Empresa.LocalizarPorCodigo(loja));
                        if (emprgedPend == null)
                        {
                            Util.CriarLog("Não foi possível processar Loja: " + loja, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                            bTrExecGED = false;
                            continue;
                        }
                        Util.CriarLog("", "", "", false, false, false, false);
                        Util.CriarLog("Processando GED Loja " + loja + " / " + dirGED.FullName, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);

                        DirectoryInfo diGEDpend = new DirectoryInfo(dirGED.FullName);


                        foreach (FileInfo item in diGEDpend.GetFiles())
                        {
                            try
                            {
                                // Any file whose name contains "PENDENTE", in any letter case, is
                                // deleted without being sent.
                                if (item.Name.ToUpper().Contains("PENDENTE"))
                                {
                                    Util.CriarLog("Arquivo " + item.FullName + " é um Pendente e não será enviado.", "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                                    if (File.Exists(item.FullName))
                                    {
                                        File.Delete(item.FullName);
                                    }
                                    continue;
                                }
                                // The same XmlDocument is reused for every file. Load replaces the
                                // previous content, and a file that fails to parse throws into the
                                // catch below, which moves it to the ERRO folder.
                                wsXML.Load(item.FullName);
                                conteudo = wsXML.InnerXml;

                                if (wsXML.InnerXml != "")
                                {
                                    try
                                    {
                                        Util.CriarLog("", "", "", false, false, false, false);
                                        // The last three characters of the name must be digits.
                                        // For example, "...xml.007" gives caixa 7. A file without
                                        // them is logged and left in place, so it is found again
                                        // on the next pass.
                                        if (!int.TryParse(Util.Right(item.Name, 3), out iCaixa))
                                        {
                                            Util.CriarLog("Arquivo " + item.FullName + " não possui no final extensão com número do caixa formatado com 3 digitos (exemplo 001), não será processado nas tabelas do WS", "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                                            continue;
                                        }
                                        iCaixa = Convert.ToInt32(Util.Right(item.Name, 3));

                                        Util.CriarLog("Enviando arquivo " + item.FullName, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                                        RenneTra.clsGED ged = new RenneTra.clsGED();
                                        // The store comes from the folder name, not from the XML.
                                        // The full path is passed along with the name and the
                                        // content.
                                        ged.GED_ProcessarEnvio(item.Name, conteudo, loja, ref ocExec, false, "", item.FullName);
                                        // Waits three seconds after each send, so one store with n
                                        // files takes at least 3n seconds.
                                        Thread.Sleep(3000);
                                    }
                                    catch (Exception ex)
                                    {
                                        Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarGEDPendente", false, true, false, false, TipoLog.GED);
                                    }
                                }
                                else
                                {
                                    Util.CriarLog("TrProcessarGEDPendente - Arquivo não possui conteúdo, não será processado", "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                                }
                            }
                            catch (Exception ex)
                            {
                                Util.CriarLog("Erro ao ProcessarGEDPendente: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "TrProcessarGEDPendente", false, true, false, false, TipoLog.GED);
                                if (File.Exists(item.FullName))
                                {
                                    // Failed files go under ERRO, then a month-year folder, then
                                    // "Dia-" with a two-digit day. The file is copied with
                                    // overwrite and then deleted, so a name that fails twice on
                                    // the same day replaces the earlier copy.
                                    pathSaida = dirGED.FullName + "\\ERRO\\" + DateTime.Now.Date.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00");
                                    Util.CriarLog("ProcessarGEDPendente - Arquivo com falha: " + item.FullName + ". Será movido para pasta " + pathSaida, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
                                    if (!Directory.Exists(pathSaida))
                                    {
                                        Directory.CreateDirectory(pathSaida);
                                    }
                                    File.Copy(item.FullName, pathSaida + "\\" + item.Name, true);

                                    if (File.Exists(item.FullName))
                                    {
                                        File.Delete(item.FullName);
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An error at folder level skips the rest of that store's files. The
                        // remaining store folders are still processed.
                        Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "WsNFCe", "TrProcessarGEDPendente", false, true, false, false, TipoLog.GED);
                    }
                }

                Util.CriarLog("Processamento de ProcessarGEDPendente (Executado)", "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);

                // Only reached when the outer try finishes normally. If the outer catch runs
                // instead, the flag can stay true and later calls to WSProcessarPendGED will not
                // start a new thread.
                bTrExecGED = false;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarGEDPendente", false, false, false, false, TipoLog.GED);
            }
        }

        /// <summary>
        /// Thread-friendly wrapper with an object parameter. It hands dados to XMLPendenteBDMysql
        /// and logs anything that escapes.
        /// </summary>
        public static void TrProcessarXMLPendenteBDMysql(object dados = null)
        {
            try
            {
                XMLPendenteBDMysql.TrProcessarXMLPendenteBDMysql(dados);
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrProcessarXMLPendenteBDMysql", false, true, false, false);
            }
        }

        /// <summary>
        /// Passes through the result of XMLPendenteBDMysql.Processar. An exception is put into
        /// Erros as message plus stack trace and gives false.
        /// </summary>
        public static bool ProcessarXMLPendenteBDMysql(FileInfo arquivo, int Loja, ref string Erros)
        {
            try
            {
                return XMLPendenteBDMysql.Processar(arquivo, Loja, ref Erros);
            }
            catch (Exception ex)
            {
                Erros = ex.Message + " / " + ex.StackTrace;
                Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "WsNFCe", "ProcessarXMLPendenteBDMysql", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// Returns an empty string when the version lookup throws.
        /// </summary>
        public string VersaoDotNet()
        {
            string StrVersao = "";
            try
            {
                StrVersao = GetDotNetVersion.VersaoDOTNET();
            }
            catch (Exception ex)
            {
                Util.CriarLog("Não foi possível verificar versão DOTNET - Erro: " + ex.Message + " / Linha: " + ex.StackTrace, "", "", false, false, false, false);
            }
            return StrVersao;
        }

        /// <summary>
        /// Rebuilds GED files for one month from its wslinear table into "PendenteEnvioGED\LJnnn"
        /// folders. These are the folders TrProcessarGEDPendente later sends from. It always
        /// returns true, even when the query or a rebuild fails.
        /// </summary>
        public static bool ExportaXMLPendenteGED(string strData, int Filial = 0)
        {
            try
            {
                Util.CriarLog("Exportar arquivos Pendente GED", "MonitorNFCe", "WSProcessarPendGED", true, false, false, false);

                string diretorio = clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteEnvioGED";
                // An empty strData means the current month. Any other text goes through
                // DateTime.Parse, and a text that does not parse ends in the outer catch.
                DateTime data = strData == "" ? DateTime.Now : DateTime.Parse(strData);
                // With Filial 0 no filial condition is added. Otherwise it adds "and filial = N"
                // to both halves of the union.
                var strFilial = Filial == 0 ? "" : @" and filial = " + Filial;
                string StrTabela = @"wslinear" + data.ToString("MMyy") + "_arqs";

                // Both halves pick rows not yet confirmed by GED, dated before yesterday, with a
                // transmission protocol, and with loja 1. The first half takes every status except
                // 4. The second takes status 4 only when xmlnfce_inut is set. UNION also removes
                // rows that appear twice.
                DataTable dt = BaseModel.ExecutaQueryDT(@"select * from " + StrTabela + @" WHERE (statusged=0 or idged=0) AND DATA < date_add(CURDATE(), INTERVAL -1 day)   AND wsnprot_trans <> '' AND loja = 1 AND status_arq <> 4 " + strFilial + " " +
                    "UNION " +
                    " select * from " + StrTabela + @" WHERE (statusged=0 or idged=0) AND DATA < date_add(CURDATE(), INTERVAL -1 day)  AND wsnprot_trans <> '' AND loja = 1 AND status_arq = 4 AND (xmlnfce_inut IS not NULL OR xmlnfce_inut <> '') " + strFilial + "");

                string erro = "";

                foreach (DataRow item in dt.Rows)
                {
                    try
                    {
                        PainelNFCe painel = new PainelNFCe();
                        // The target folder uses the row's Loja with three digits, so Loja 1 gives
                        // "LJ001". This matches the folder format that TrProcessarGEDPendente
                        // parses.
                        painel.RecriarArquivo(item, true, Convert.ToInt32(item["status_arq"]), diretorio + "\\LJ" + Convert.ToInt32(item["Loja"]).ToString("000"), Convert.ToInt32(item["Loja"]), ref erro, 0);
                    }
                    catch (Exception ex)
                    {
                        Util.CriarLog("Erro ao recriar XML Pendente GED: " + ex.Message, "MonitorNFCE", "ExportaXMLPendenteGED", false, false, false, false);
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao exportar arquivos para a pasta PendentesGED: " + ex.Message, "MonitorNFCe", "WSProcessarPendGED", false, true, false, false);
            }
            return true;
        }

        /// <summary>
        /// The export always runs first and synchronously, whether or not a thread is started. The
        /// method returns true both when it starts a thread and when one is already marked as
        /// running.
        /// </summary>
        public static bool WSProcessarPendGED(bool bExecPendGED = false, string strData = "", int Filial = 0)
        {
            ExportaXMLPendenteGED(strData, Filial);
            try
            {
                Dictionary<string, object> dictdados = new Dictionary<string, object>();

                // bTrExecGED is set by the GED thread itself, so the check only sees a pass that
                // has already reached its first store folder.
                if (bTrExecGED == false)
                {
                    Util.CriarLog("Processar arquivos Pendente GED", "MonitorNFCe", "WSProcessarPendGED", true, false, false, false);
                    Util.CriarLog("Iniciando Processamento de Pendente GED", "MonitorNFCe", "WSProcessarPendGED", false, false, false, false);

                    if (tGED != null)
                    {
                        // Any previous GED thread object is aborted before it is replaced. That
                        // object may already have finished its work.
                        tGED.Abort();
                    }
                    tGED = new Thread(TrProcessarGEDPendente);
                    // A background thread does not keep the process alive, and the lowest priority
                    // lets the three-second-paced sends yield to other work.
                    tGED.IsBackground = true;
                    tGED.Priority = ThreadPriority.Lowest;

                    Util.CriarLog("Iniciando Thread Pendente GED", "MonitorNFCe", "WSProcessarPendGED", false, false, false, false);

                    dictdados.Add("bExecPendGED", bExecPendGED);

                    tGED.Start(dictdados);
                }
                else
                {
                    Util.CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSProcessarPendGED", false, false, false, false);
                }

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog(ex.Message, "MonitorNFCe", "WSProcessarPendGED", false, true, false, false);
                return false;
            }
        }

        /// <summary>
        /// Asks the tax service to resolve one pending NFC-e by its key. When that succeeds, it
        /// deletes the matching pending file from the store's PEND folder. It returns the
        /// resolver's result, or false when an exception is caught.
        /// </summary>
        public static bool VerificarPendenteChave(int nCaixa, int nLojaNFCe, int iSerieNFCe, long lNumNFCe, string StrChaveNFe, string LayoutNFCe)
        {
            object ReceberXML = null;
            Dictionary<string, string> parsConsultar_nfce = new Dictionary<string, string>();
            // These setup lines run before the try, so an exception here, such as in the store
            // lookup, reaches the caller instead of being logged.
            ArquivoIni sISManager = new ArquivoIni(string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
            String filePasta = EvneNex.Util.GetPathPastaPEND();
            // The store number is padded to three digits, so store 5 gives the "LJ005" subfolder.
            filePasta = string.Format(filePasta + "\\LJ{0}", string.Format("{0:000}", Convert.ToInt32(nLojaNFCe)));
            Empresa empr = Empresa.LocalizarPorCodigo(nLojaNFCe);
            ProcessamentosNFCe trNfeCte = new ProcessamentosNFCe();
            RenneTra.clsGED trGED = new RenneTra.clsGED();
            bool bRetFirst = false;

            wsLinear_arqs arq = new wsLinear_arqs();
            string fileDel ="";
            try
            {
                bool bSubstituicao = false;
                // Substitution cancelling is read from the shared parameter scope 9999, while
                // environment and timeout are read per store.
                if (DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO", true, 9999) == "1")
                {
                    bSubstituicao = true;
                }

                string tpAmb = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, nLojaNFCe);
                string tmOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, nLojaNFCe);

                // short.Parse throws if the environment parameter is empty or not numeric, which
                // ends in the catch with false. 65 is the NFC-e document model code.
                var NFCe = new clsNFCe(new SefazService(short.Parse(tpAmb), 65));
                NFCe.TipoAmbiente = tpAmb;
                NFCe.TimeOutTransmissao = tmOut;
                String xDirBase = clsGeralBM.RetornaDiretorioBase();
                NFCe.DefinirAppPath(xDirBase, "", "0", "", "", EvneNex.Model.clsGeralBM.RetornaDiretorioBaseINI());
                parsConsultar_nfce.Add("caixa", nCaixa.ToString());
                //loja escolhi passar junto com a chave ( VelleTo.cs - 283)
                parsConsultar_nfce.Add("serie", iSerieNFCe.ToString());
                parsConsultar_nfce.Add("NumNFCe", lNumNFCe.ToString());
                parsConsultar_nfce.Add("tipoconsulta", "1");
                parsConsultar_nfce.Add("chaveNFCe", StrChaveNFe);

                // Folder for the GED output: base "NFCe", then a month-year folder, then "Dia-"
                // with a two-digit day of the current date.
                string GEDPath = clsGeralBM.RetornaDiretorioBase() + "NFCe\\"+ DateTime.Now.ToString("MM-yyyy") + "\\Dia-"+ DateTime.Now.Day.ToString("00");

                bRetFirst = NFCe.ResolverPendentesChave(parsConsultar_nfce, empr, arq, true, ref ReceberXML, GEDPath, trNfeCte, "", trGED, bSubstituicao);

                // The name must match the pending file exactly: "NFe" + key + "-Pendente.xml." +
                // caixa with three digits. For example, caixa 7 gives the suffix ".007". The file
                // is deleted only when the resolver returned true.
                fileDel = filePasta + "\\NFe" + StrChaveNFe + "-Pendente.xml." + string.Format("{0:000}", nCaixa);
                if (bRetFirst && File.Exists(fileDel))
                {
                    File.Delete(fileDel);
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao resolver pendente por chave: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "VerificarPendenteChave");
                bRetFirst = false;
            }

            return bRetFirst;
        }
    }
}
