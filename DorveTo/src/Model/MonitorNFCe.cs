/*
 * Sets up and drives the NFC-e services. It reads settings from the parametro table to configure
 * clsNFCe and SefazService, and it queries SEFAZ for service status. It also starts background
 * workers for contingency and pending processing and for synchronization. Each worker lives in a
 * static Thread field, and its start method aborts any thread already stored there before
 * replacing it, unless the bTrExec or bTrExecSinc flag is set. Parameters reach the workers as a
 * dictionary passed to Thread.Start. Failures are caught, logged through Util.CriarLog, and turned
 * into a false or empty result rather than rethrown.
 */
using System;
using System.Collections.Generic;
using System.Web;
using EvneNex.Model;
using EvneNex.Services;
using EvneNex.DB;
using VelleTo;
using System.Windows.Forms;
using EvneNex;
using System.Threading;
using System.Net.Http;
using System.Net.Http.Formatting;
using DorveTo.Controllers;

namespace DorveTo.Model
{
    public partial class MonitorNFCe : EvneNex.Model.BaseModel
    {
        #region --> Classe de Execução das Threads

        /// <summary>
        /// Static fields, so every MonitorNFCe instance shares one worker of each kind;
        /// tContingencia and tSinc are the ones replaced by the start methods below.
        /// </summary>
        private static Thread tContingencia;
        private static Thread tGED;
        private static Thread tProtGED;
        private static Thread tRej526;
        private static Thread tSinc;
        private static Thread tEnvioGed;
        private static Thread tPendProc;
        private static Thread tRegRetroativo;
        private static DateTime dultimaFalhaSefaz = DateTime.Now.AddDays(-1);
        private static int iquantFalhaSefaz;
        #endregion

        /// <summary>
        /// Builds a fresh clsNFCe with no SEFAZ service only to read its DLL version string.
        /// </summary>
        public string VersaoDLL_Linear()
        {
            clsNFCe NFCe = new clsNFCe();
            return NFCe.VersaoDLL();
        }

        /// <summary>
        /// Adiciona os parâmetros da classe clsNFCe
        /// </summary>
        public bool ParametrosWS(ref string sLinhaInfo)
        {
            try
            {
                string NameDirBase = clsGeralBM.RetornaDiretorioBase();
                Int16 iAmbiente = Convert.ToInt16(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor"));
                clsNFCe CLNFCe = new clsNFCe(new SefazService(iAmbiente, 65));
                CLNFCe.DefinirAppPath(NameDirBase, "", "0", "", "", clsGeralBM.RetornaDiretorioBaseINI());
                int iTimeOutWS = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIMEOUT_WS'", "pr_valor"));
                // A stored zero means unset: ambient falls back to 1 and timeout to 10 seconds.
                // These defaults reach DefinirParamWS and the label, while the SefazService above
                // was built with the raw ambient value.
                if (iAmbiente == 0)
                    iAmbiente = 1;
                if (iTimeOutWS == 0)
                    iTimeOutWS = 10;

                // Ambient 2 is labelled HOMOLOGAÇÃO; every other value, including the defaulted 1,
                // is labelled PRODUÇÃO. The label goes back to the caller through the ref
                // parameter.
                if (iAmbiente == 2)
                    sLinhaInfo = "HOMOLOGAÇÃO";
                else
                    sLinhaInfo = "PRODUÇÃO";

                // The stored timeout is in seconds and is converted to milliseconds here, so the
                // default of 10 becomes 10000.
                bool bConfiguraCLNFCe = CLNFCe.DefinirParamWS(iAmbiente, iTimeOutWS * 1000);

                // Certificates are downloaded after the web service is configured. The result
                // still reflects only DefinirParamWS, unless a later step throws and the catch
                // returns false.
                Util.CriarLog("Carregando certificados", "MonitorNFCe", "ParametrosWS");
                Util.WS_Download_Certificados();
                Util.CriarLog("Certificados carregados", "MonitorNFCe", "ParametrosWS");

                clsGeral.GerarInfoLogWS();



                return bConfiguraCLNFCe;
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro: " + e.Message, "MonitorNFCe", "ParametrosWS", false, true);
                return false;
            }
        }

        /// <summary>
        /// Executa a criação da estrutura no banco de dados
        /// </summary>
        public static void wsExecutaEstrutura()
        {
            try
            {
                // Exceptions are logged and swallowed, so callers carry on even if the schema step
                // fails.
                Estrutura.ExecutarEstrutura();
            }
            catch (Exception Ex)
            {
                Util.CriarLog("Erro: " + Ex.Message, "MonitorNFCe", "wsExecutaEstrutura", false, true);
            }
        }

        /// <summary>
        /// Envia chamada para conexão com a sefaz (Webservice de Consulta de Status)
        /// </summary>
        public string wsStatus()
        {
            #region --> Variáveis
            var empresa = new Empresa();
            string stpAmb = DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE");
            string TipoTimeOut = DBHelper.LerParametro("PDV_NFCE_TIMEOUT_WS");

            #endregion

            // short.Parse throws if the ambient parameter is not numeric; nothing in this method
            // catches it.
            SefazService sefaz = new SefazService(short.Parse(stpAmb), 65);
            clsNFCe clNFCe = new clsNFCe(sefaz);

            // Only the company with code 1 is checked. A missing company yields an empty string
            // and a missing A1 certificate yields a fixed error text, and neither calls SEFAZ.
            empresa = Empresa.LocalizarPorCodigo(1, false);
            if (empresa == null)
                return "";
            if (empresa.CER_A1 == null)
            {
                Util.CriarLog("Não há nenhum certificado vinculado", "WsNFCe", "ProcessarWSLinear", false, true);
                return "9007 - Certificado Digital - Inválido ou não inserido";
            }


            string NameDirBase = clsGeralBM.RetornaDiretorioBase();

            string sPathIni = @"c:\teste";

            clNFCe.DefinirAppPath(NameDirBase, sPathIni, "0", "", "", clsGeralBM.RetornaDiretorioBaseINI());

            object cStatus = null;
            string msgStatus = "";

            // cStatus and msgStatus are filled by reference; only the message is returned. "65" is
            // the document model and "4.00" the layout version passed to the service.
            sefaz.wsStatusServico(empresa, ref cStatus, empresa.UF, ref msgStatus, "65", "4.00");

            return msgStatus;

        }

        #region --> Web Service WS

        /// <summary>
        /// Aborta a thread que verifica o arquivo xml em contingência
        /// </summary>
        public void WsAbortThread()
        {
            try
            {
                // If the thread was never created, tContingencia is null and the exception is
                // logged as an inactive thread.
                tContingencia.Abort();
            }
            catch (Exception)
            {
                Util.CriarLog("Thread não ativa!", "MonitorNFCe", "WsAbortThread", true);
            }
        }
        #endregion

        public static bool WsEnviarContingencia(string loja = "")
        {
            try
            {
                // The store filter travels to the worker under the key "Filiais", because
                // Thread.Start takes a single object argument.
                Dictionary<string, object> dicParametros = new Dictionary<string, object>();
                dicParametros.Add("Filiais", loja);

                #region ---> Teste Processamento XMLs CF-e Contingência e Pendentes

                // A ProcessarCONTPEND of zero disables the feature; the method returns false
                // without touching any thread.
                if (clsGeralBM.configWS.ProcessarCONTPEND == 0)
                {
                    Util.CriarLog("Processamento de Contingências e Pendencias desabilitados", "MonitorNFCe", "WSEnviarContingencia");
                    return false;
                }

                if (!bTrExec)
                {
                    Util.CriarLog("Processar arquivos em contingência e pendentes", "WsNFCe", "ProcessarWSLinear", true);
                    Util.CriarLog("Iniciando Processamento de Contingências e Pendencias", "MonitorNFCe", "WSEnviarContingencia");
                    // Any earlier contingency thread is aborted before the field is overwritten.
                    // The new thread is background, so it does not keep the process alive, and it
                    // runs at the lowest priority.
                    if (tContingencia != null)
                    {
                        tContingencia.Abort();
                    }
                    tContingencia = new Thread(TrEnviarContingencia);
                    tContingencia.IsBackground = true;
                    tContingencia.Priority = ThreadPriority.Lowest;
                    Util.CriarLog("Iniciando Thread Contingencias e Pendentes", "MonitorNFCe", "WSEnviarContingencia");
                    tContingencia.Start(dicParametros);
                }
                else
                {
                    // When a run is already flagged, nothing starts, but the method still returns
                    // true.
                    Util.CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSEnviarContingencia");

                }
                #endregion

                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog(e.Message, "MonitorNFCe", "TrEnviarContingência", false, true);
                return false;
            }
        }


        public static bool WsEnviarSincronizarWS_LogCFe(int TipoProc = 0, WsNFCeController.DadosTX dadosTX = null)
        {
            try
            {
                #region ---> Teste Processamento XMLs Divergentes

                // Same start pattern as the contingency worker, guarded by bTrExecSinc instead of
                // bTrExec.
                if (!bTrExecSinc)
                {
                    if (tSinc != null)
                    {
                        tSinc.Abort();
                    }
                    tSinc = new Thread(TrProcessarDivergencias_WS_LogCFe);
                    tSinc.IsBackground = true;
                    tSinc.Priority = ThreadPriority.Lowest;
                    Dictionary<string, object> dicParam = new Dictionary<string, object>();
                    // TipoProc is passed as a string, and dadosTX may be null when the caller
                    // omits it.
                    dicParam.Add("iTipoProc", TipoProc.ToString());
                    dicParam.Add("dadosTX", dadosTX);
                    tSinc.Start(dicParam);
                }
                else
                {
                    Util.CriarLog("Existe uma Thread em execução!", "MonitorNFCe", "WSEnviarContingencia");

                }
                #endregion

                // True means the call did not throw, not that a new synchronization thread was
                // started.
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog(e.Message, "MonitorNFCe", "TrEnviarContingência", false, true);
                return false;
            }
        }
    }
}
