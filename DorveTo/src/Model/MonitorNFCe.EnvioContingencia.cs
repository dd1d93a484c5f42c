/*
 * Runs one sweep of NFC-e contingency work across every store subfolder of two root folders.
 * First, each contingency folder goes to clsNFCe.EnviarContingencia. Then each pending folder is
 * cleaned and handed twice to ResolverPendentes. The run ends with an optional pass over pending
 * authorized notes, a MySQL pending-XML pass and an error-listing pass over both roots. Global
 * parameters are read once, while environment, timeout, CSC and token are re-read per store and
 * set on one reused clsNFCe instance per phase. The shared static bTrExec flag is true for the
 * whole run and reset at the very end.
 */
using TaltaBex;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading;
using static DorveTo.RenneTra.clsGED;
using TaltaBex.Model;
using CydeRo.Entities;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Services;
using EvneNex.Entities.Vendas;
using System.IO.Compression;
using EvneNex;
using VelleTo;
using System.Web;

namespace DorveTo.Model
{
    public partial class MonitorNFCe : BaseModel
    {
        /// <summary>
        /// dados is dynamic and only its "Filiais" entry is used; when that entry is null or empty,
        /// no store filter is applied and every store folder is processed.
        /// </summary>
        public static void TrEnviarContingencia(dynamic dados)
        {
            try
            {
                EvneNex.Util.CriarLog("Start da Thread CONTINGENCIA", "MonitorNFCe", "TrEnviarContingencia");
                // A non-numeric parameter value makes Convert.ToInt16 throw here, before any
                // folder is touched, and the outer catch then logs and ends the run.
                short cod_versao_sefaz = Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor"));
                clsNFCe oClsNFCe = new clsNFCe(new SefazService(cod_versao_sefaz, 65));
                clsNFCe oClsNFCePendente = new clsNFCe(new SefazService(cod_versao_sefaz, 65));
                string tipo_ambiente = "";
                string strTimeOut = "16";
                // Set before any work so other code reading bTrExec sees the run as active; it is
                // cleared only after the outer try/catch.
                bTrExec = true;
                int codigoLoja = 0;
                string OpcaoValidade = "";
                string strNomeIni = string.Format("{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI());
                string VersaoNFCe = "";
                new ArquivoIni(strNomeIni);

                wsLinear_arqs oArqImp = new wsLinear_arqs();
                Empresa oLoja;
                ProcessamentosNFCe oProcessamento = new ProcessamentosNFCe();
                

                // codigoLoja is still 0 at this point, so this and the hours parameter are read
                // for store 0, while the substitution mode below is read for store 9999.
                int nTipoProcessa = Convert.ToInt32(DBHelper.LerParametro("NFCE_APLICACAO_PROCESSA_XML", true, codigoLoja));

                int pdv_tp_canc_sub = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO", true, 9999));
                int nhoras_canc_sub = Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO_HORAS", true, codigoLoja));

                // Zero or a negative value falls back to 168 hours, e.g. a stored 0 becomes 168
                // and is passed to both ResolverPendentes calls and the authorized-pending pass.
                if (nhoras_canc_sub <= 0)
                {
                    nhoras_canc_sub = 168;
                }

                // A value of 0 selects NFCE; after the switch, any value other than OUTROS or NFCE
                // leaves the processing object null for every store.
                if (nTipoProcessa == 0)
                {
                    nTipoProcessa = (int)TipoProcSistema.NFCE;
                }

                switch (nTipoProcessa)
                {
                    case (int)TipoProcSistema.OUTROS:
                    case (int)TipoProcSistema.NFCE:
                        break;
                    default:
                        oProcessamento = null;
                        break;
                }

                // Keeps the global choice so each store starts from it again, because a CE store
                // overrides oProcessamento with null.
                ProcessamentosNFCe oProcessamentoPadrao = oProcessamento;

                DorveTo.RenneTra.clsGED objGed = new RenneTra.clsGED();

                string diretorio = "";
                // Fetched once and shared by every EnviarContingencia call in this run.
                List<int> lstConsumoIndevido = clsGeralBM.BuscaRejeicao_ConsumoIndevido();
                
                diretorio = Util.GetPathPastaCONT();

                // Creating the folder first keeps GetDirectories from throwing on a missing root;
                // a new empty root simply yields no stores.
                if (!Directory.Exists(diretorio))
                    Directory.CreateDirectory(diretorio);

                DirectoryInfo oDir = new DirectoryInfo(diretorio);

                DirectoryInfo[] oDirs = oDir.GetDirectories();

                EvneNex.Util.CriarLog("Validar diretorios de CONTINGENCIA", "MonitorNFCe", "TrEnviarContingencia");

                foreach (DirectoryInfo oD in oDirs)
                {
                    try
                    {
                        EvneNex.Util.CriarLog("Contingencias do diretorio: " + oD.FullName, "MonitorNFCe", "TrEnviarContingencia");
                        // The store code is everything after the first two characters of the
                        // folder name, e.g. "XX12" gives 12; a shorter or non-numeric name throws,
                        // is logged by the per-folder catch, and the loop moves on.
                        codigoLoja = Convert.ToInt32(oD.Name.Substring(2));
                        if (!string.IsNullOrEmpty(dados["Filiais"]) && !clsGeral.ValidaLoja(dados["Filiais"], codigoLoja))
                        {
                            EvneNex.Util.CriarLog("Loja não permitida para processamento " + codigoLoja.ToString(), "MonitorNFCe", "TrEnviarContingencia");
                            continue;
                        }

                        EvneNex.Util.CriarLog("Loja a ser processada: " + codigoLoja.ToString(), "MonitorNFCe", "TrEnviarContingencia");
                        oLoja = new Empresa();
                        oLoja = Empresa.LocalizarPorCodigo(codigoLoja);
                        // Reset before the CE check so a previous CE store's null does not carry
                        // over to this store.
                        oProcessamento = oProcessamentoPadrao;
                        // A folder whose code has no matching store is skipped without a log
                        // entry.
                        if (oLoja == null)
                        {
                            continue;
                        }

                        if (oLoja.UF == "CE")
                        {
                            oProcessamento = null;
                        }

                        tipo_ambiente = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, codigoLoja);
                        strTimeOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, codigoLoja);

                        // Environment and timeout are set before DefinirAppPath, and all are
                        // overwritten for each store, so the instance always carries the current
                        // store's settings.
                        oClsNFCe.TipoAmbiente = tipo_ambiente;
                        oClsNFCe.TimeOutTransmissao = strTimeOut;

                        // Read per store in this loop, with "4.00" used when the stored value is
                        // blank.
                        VersaoNFCe = DBHelper.LerNome("parametro", "empresa = " + Convert.ToString(oLoja.Emp_Codigo) +
                            " and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C");

                        if (VersaoNFCe.Trim() == "")
                        {
                            VersaoNFCe = "4.00";
                        }
                        string strPathBASE = clsGeralBM.RetornaDiretorioBase();
                        string strCSC = oLoja.CSC;
                        string strIDTOKEN = oLoja.IDToken.ToString();

                        oClsNFCe.DefinirAppPath(strPathBASE, "", "0", strCSC, strIDTOKEN, clsGeralBM.RetornaDiretorioBaseINI());
                        EvneNex.Util.CriarLog("***Thread CONTINGENCIA***", "MonitorNFCe", "TrEnviarContingencia");

                        object erro = null;
                        // A fresh integration-database connection is opened for each folder and
                        // disposed right after EnviarContingencia returns.
                        using (IDbConnection oConn = DBHelper.ConexaoBD(BancoConexao.DB_INTEGRACAO))
                        {
                            CydeRoArqs oDbLinear = new CydeRoArqs(DateTime.MinValue, oConn);
                            // erro is passed by reference but not examined afterwards; failures
                            // surface only as exceptions caught below.
                            oClsNFCe.EnviarContingencia(oD.FullName, true, oLoja, "0", true, oDbLinear, oArqImp, oConn, "", "", "", oProcessamento, objGed, ref erro, lstConsumoIndevido);
                        }

                        oLoja = null;
                        EvneNex.Util.CriarLog("Contingencias finalizada do diretorio: " + oD.FullName, "MonitorNFCe", "TrEnviarContingencia");
                    }
                    catch (Exception e)
                    {
                        // A failure in one folder is logged with its stack trace and does not stop
                        // the remaining folders.
                        EvneNex.Util.CriarLog("Erro ao processar contingencia: " + e.Message + " / " + e.StackTrace + " no diretorio " + oD.FullName, "MonitorNFCe", "TrEnviarContingencia");
                    }
                }

                EvneNex.Util.CriarLog("Processamento de Contingencias (Executado)", "MonitorNFCe", "TrEnviarContingencia");

                // Second phase: pending folders use the same naming rule, filter and per-store
                // setup, with a separate clsNFCe instance.
                diretorio = Util.GetPathPastaPEND();

                if (!Directory.Exists(diretorio))
                    Directory.CreateDirectory(diretorio);

                DirectoryInfo oDir2 = new DirectoryInfo(diretorio);

                foreach (DirectoryInfo oD in oDir2.GetDirectories())
                {
                    try
                    {
                        oLoja = new Empresa();
                        codigoLoja = Convert.ToInt32(oD.Name.Substring(2));

                        if (!string.IsNullOrEmpty(dados["Filiais"]) && !clsGeral.ValidaLoja(dados["Filiais"], codigoLoja))
                        {
                            EvneNex.Util.CriarLog("Loja não permitida para processamento " + codigoLoja.ToString(), "MonitorNFCe", "TrEnviarContingencia");
                            continue;
                        }

                        EvneNex.Util.CriarLog("Processamento de Pendentes da Loja: " + codigoLoja.ToString(), "MonitorNFCe", "TrEnviarContingencia");
                        oLoja = Empresa.LocalizarPorCodigo(codigoLoja);
                        oProcessamento = oProcessamentoPadrao;
                        if (oLoja == null)
                        {
                            continue;
                        }

                        if (oLoja.UF == "CE")
                        {
                            oProcessamento = null;
                        }

                        tipo_ambiente = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, codigoLoja);
                        strTimeOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS", true, codigoLoja);

                        oClsNFCePendente.TipoAmbiente = tipo_ambiente;
                        oClsNFCePendente.TimeOutTransmissao = strTimeOut;

                        // This loop does not re-read the layout version; it keeps the value from
                        // the last store of the contingency loop or the "4.00" default.
                        if (VersaoNFCe.Trim() == "")
                        {
                            VersaoNFCe = "4.00";
                        }
                        string strPathBASE = clsGeralBM.RetornaDiretorioBase();
                        string strCSC = oLoja.CSC;
                        string strIDTOKEN = oLoja.IDToken.ToString();

                        oClsNFCePendente.DefinirAppPath(strPathBASE, "", "0", strCSC, strIDTOKEN, clsGeralBM.RetornaDiretorioBaseINI());

                        // Runs before resolution so files matched by this pattern are handled by
                        // Remover_NFCe_Pendente_Devolvida before ResolverPendentes sees the
                        // folder.
                        Remover_NFCe_Pendente_Devolvida(oD.FullName, "NFe????????????????????????????????????????????-Pendente.xml*",codigoLoja);

                        EvneNex.Util.CriarLog("***Thread PENDENTES***\nPastaRX: ", "MonitorNFCe", "TrEnviarContingencia");

                        object erro = null;
                        // Parametro para cancelar e criar nova nota a partir da nota pendente.
                        bool bNFCe_CANC_SUBST = Convert.ToBoolean(Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_CANC_SUBSTITUICAO", true, Convert.ToInt32(oLoja.Emp_Codigo))));

                        // First pass handles plain pending notes; the second call uses the
                        // cancellation pattern on the same folder, settings and erro reference.
                        oClsNFCePendente.ResolverPendentes(oD.FullName, oLoja, "0", Convert.ToInt32(codigoLoja),
                            oArqImp, true, 1, OpcaoValidade, oProcessamento, objGed, "", bNFCe_CANC_SUBST, "NFe????????????????????????????????????????????-Pendente.xml*", nhoras_canc_sub, ref erro);

                        oClsNFCePendente.ResolverPendentes(oD.FullName, oLoja, "0", Convert.ToInt32(codigoLoja),
                            oArqImp, true, 1, OpcaoValidade, oProcessamento, objGed, "", bNFCe_CANC_SUBST, "NFe????????????????????????????????????????????-CANC-Pendente.xml*", nhoras_canc_sub, ref erro);
                        oLoja = null;
                        EvneNex.Util.CriarLog("Processamento de Pendentes finalizado da Loja: " + codigoLoja.ToString(), "MonitorNFCe", "TrEnviarContingencia");
                    }
                    catch (Exception e)
                    {
                        EvneNex.Util.CriarLog("Erro ao tentar resolver pendentes em: " + e.Message + " / " + e.StackTrace + " no diretorio " + oD.FullName, "MonitorNFCe", "TrEnviarContingencia");
                    }
                }

                EvneNex.Util.CriarLog("Processamento de Pendentes (Executado)", "MonitorNFCe", "TrEnviarContingencia");

                // Only when the global substitution mode read for store 9999 is exactly 1 are
                // already-authorized pending notes reprocessed, within the configured hours.
                if (pdv_tp_canc_sub == 1)
                {
                    TrProcessarPendetesAutorizados(nhoras_canc_sub);
                }
                // Each follow-up pass has its own try so a failure in one does not skip the next;
                // these catches log only a fixed message, not the exception.
                try
                {
                    TrProcessarXMLPendenteBDMysql(dados);
                    EvneNex.Util.CriarLog("Processamento de ProcessarXMLPendenteBDMysql (Executado)", "MonitorNFCe", "TrEnviarContingencia");
                }
                catch (Exception)
                {
                    EvneNex.Util.CriarLog("Falha ao processar ProcessarXMLPendenteBDMysql", "MonitorNFCe", "TrEnviarContingencia", false, true);
                }

                try
                {
                    // Error listing covers both the contingency and the pending roots with the
                    // same store filter.
                    var dir = Util.GetPathPastaCONT();
                    TrataErrosContingencia.ListaDir(dir, dados["Filiais"]);
                    dir = Util.GetPathPastaPEND();
                    TrataErrosContingencia.ListaDir(dir, dados["Filiais"]);
                    EvneNex.Util.CriarLog("TrataErrosContingencia (Executado)", "MonitorNFCe", "TrEnviarContingencia");
                }
                catch (Exception)
                {
                    EvneNex.Util.CriarLog("Falha ao processar TrataErrosContingencia", "MonitorNFCe", "TrEnviarContingencia", false, true);
                }
            }
            catch (Exception ex)
            {
                // Reached by failures outside the per-folder catches, such as the initial
                // parameter reads, which end the rest of the run.
                EvneNex.Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "MonitorNFCe", "TrEnviarContingencia", false, true);
            }
            // Placed after the outer catch so the flag is cleared whether the run finished or was
            // aborted by a logged exception.
            bTrExec = false;
        }
    }
}
