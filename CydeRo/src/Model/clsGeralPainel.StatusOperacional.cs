/*
 * Keeps a current view of whether the WSLinear service is reachable and of its contingency
 * settings, and turns that view and local Windows settings into a warning icon with tooltip text.
 * THDWsLinearStatusOperacional starts or stops a System.Timers timer that calls THDWsLinear every
 * 10 seconds. Each tick posts a status query through processarConsutlasSG, which reads the host
 * from CarregarConfigWS and sends JSON through WRequest. The tick writes the shared fields
 * objTrRetorno, bWSLive, iContEnvio and the Cont_ values, which WsLinearStatusOperacional and
 * checkContigencyMode read later. The check methods only change a PictureBox and its ToolTip, and
 * they report an exception by returning false.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using CydeRo.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Model.clsGeralBM;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        #region "Thread Status Operacional"
        /// <summary>
        /// Holds the last parsed status reply as dynamic so THDWsLinear can read its members by
        /// name; processarConsutlasSG overwrites it only when a reply arrives and parses.
        /// </summary>
        public dynamic retWSTH = null;
        /// <summary>
        /// Timer callback that runs on a thread-pool thread, so a slow tick can overlap the next
        /// one; it sends a fixed status query and updates the shared live and contingency state.
        /// </summary>
        public void THDWsLinear(Object source, ElapsedEventArgs e)
        {
            try
            {
                Dictionary<string, object> data = new Dictionary<string, object>();
                // Register 999 and store 1 are sent zero-padded to three digits, so 1 becomes
                // "001"; the remaining fields go as strings, with ParametroConsulta as "0".
                data.Add("Caixa", Convert.ToInt32(999).ToString("000"));
                data.Add("Loja", Convert.ToInt32(1).ToString("000"));
                data.Add("TipoArquivo", "WS_STATUSOPERACIONAL");
                data.Add("IpCaixa", "");
                data.Add("ParametroConsulta", 0.ToString());
                data.Add("versaoDriveDll", "");
                data.Add("dataVersaoDriveDll", "");
                data.Add("dataContigenciaAuto", "");


                // Success means a non-empty reply that parsed, and retWSTH and objTrRetorno then
                // refer to the same reply object.
                if (processarConsutlasSG(data, ref objTrRetorno, ref retWSTH, "ConsultasSG", ""))
                {
                    // Only the exact text "true" turns forced temporary contingency on;
                    // checkContigencyMode shows its warning from this flag and the time below.
                    Cont_Forcar_Temporario = (retWSTH.CONTAUTO_HABILITADO == "true");
                    // A time that cannot be converted throws into the catch below after the flag
                    // above is already set, and that tick then counts as a failure.
                    Cont_TempororizadorContingencia = Convert.ToDateTime(retWSTH.CONTAUTO_TIME);
                    Cont_PDVTempororizadorContingencia = Convert.ToString(retWSTH.CONTAUTOPDV_TIME);
                    // A good reply resets the failure count, so bWSLive drops only after
                    // consecutive failures.
                    iContEnvio = 0;

                    bWSLive = true;
                    // Only the exact text "false" clears the pending-execution flag; any other
                    // value sets it.
                    if (retWSTH.CONTPEND_EXEC == "false")
                        bContPend_Exec = false;
                    else
                        bContPend_Exec = true;
                    return;
                }
                else
                {
                    // A failed request clears the contingency values at once, while bWSLive holds
                    // until the third failure in a row.
                    Cont_Forcar_Temporario = false;
                    Cont_TempororizadorContingencia = DateTime.Now;
                    Cont_PDVTempororizadorContingencia = "";
                    objTrRetorno = null;
                    // Starting from 0, the first failure makes the count 1 and the second makes it
                    // 2. The third finds 2, sets bWSLive false and restarts at 0, and bWSLive
                    // stays false until a success.
                    if (iContEnvio >= 2)
                    {
                        bWSLive = false;
                        iContEnvio = 0;
                    }
                    else
                        iContEnvio++;
                    return;
                }

            }
            catch (Exception ex)
            {
                // Exceptions count toward the same limit, but unlike a failed request they leave
                // the contingency values and objTrRetorno as they were.
                Util.CriarLog("Erro: " + ex.Message, "clsGeralPainel", "THDWSLinear");
                if (iContEnvio >= 2)
                {
                    bWSLive = false;
                    iContEnvio = 0;
                }
                else
                    iContEnvio++;
            }
        }

        /// <summary>
        /// Starts polling when bIniciarTHD is true and stops it otherwise; returns false only when
        /// an exception is thrown.
        /// </summary>
        public bool THDWsLinearStatusOperacional(int Loja, int caixa, string IpCaixa, int iTipoConsulta = 0, bool bIniciarTHD = false)
        {
            try
            {
                if (bIniciarTHD)
                {
                    // The service counts as live from the start, and the first tick comes only
                    // after the 10-second interval, so until then WsLinearStatusOperacional
                    // returns true with a null result.
                    bWSLive = true;
                    objTrRetorno = null;
                    timerVerificaAPI = new System.Timers.Timer();
                    timerVerificaAPI.Elapsed += THDWsLinear;
                    timerVerificaAPI.Interval = 10000;
                    timerVerificaAPI.Enabled = true;
                    return true;
                }
                else
                {
                    // Stopping leaves bWSLive as it was, and a tick already running may still
                    // write state after this.
                    if (timerVerificaAPI != null)
                        timerVerificaAPI.Stop();
                    if (trWS != null)
                        trWS.Abort();
                    objTrRetorno = null;
                    trWS = null;
                    return true;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Hands out the last status reply without a network call. A true result with a null object
        /// is possible before the first success and after one or two failures, because a failed
        /// request nulls objTrRetorno while bWSLive stays true.
        /// </summary>
        public bool WsLinearStatusOperacional(ref object objRetorno)
        {
            try
            {
                if (bWSLive)
                {
                    objRetorno = objTrRetorno;
                    return true;
                }
                else
                {
                    objRetorno = null;
                    return false;
                }


            }
            catch (Exception)
            {
                return false;
            }
        }
            #endregion

        /// metodo para verificar se alguns valores no windows estão divergentes/não permitidos
        public static bool checkWarningOptions(ref PictureBox pic, ref ToolTip tp)
        {
            try
            {
                String msg = "";
                // The icon is hidden first so it shows only when a check fails on this call, and
                // the tooltip text is reset to empty when every check passes.
                pic.Visible = false;

                // verificando opções regionais do windows
                if (!Util.RegionalWindowsOptions(""))
                {
                    pic.Visible = true;
                    msg = "Atenção, Foi encontrado uma configuração regional do windows não permitida. Clique na imagem para acessar o passo a passo da solução do problema.";
                    // Records which warning the icon currently stands for.
                    clickWarnning = OptionsWarning.Regionaloptions;
                }
                // setando mensagem 
                tp.SetToolTip(pic, msg);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the contingency warning for one company, or for every company when empresa is -1.
        /// </summary>
        public static bool checkContigencyMode(ref PictureBox pic, ref ToolTip tp, int empresa)
        {
            String msg = "";
            String LinhasCont = "";
            String tempoStrVerificacao = "";
            String encValue = "0";
            try
            {
                pic.Visible = false;

                if (empresa == -1)
                {

                    #region "Verifica parametro forçado de contingencia"
                    String contingencyFoced = "";
                    var emps = Empresa.Todos();
                    foreach (var emp in emps)
                    {
                        // A parameter value of 2 marks forced contingency, and matching codes
                        // collect with trailing commas, such as "1,3,".
                        if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_FORCAR_CONTINGENCIA", true, Convert.ToInt32(emp.Emp_Codigo))) == 2)
                            contingencyFoced = contingencyFoced + emp.Emp_Codigo + ",";

                        //modo contingencia automatica
                        tempoStrVerificacao = DBHelper.LerNome("wslinear_cxlive", string.Format("dt_contigenciaAuto <> '' and loja = {0}", Convert.ToInt32(emp.Emp_Codigo)), "dt_contigenciaAuto", "C");

                        // A non-empty dt_contigenciaAuto in wslinear_cxlive means automatic
                        // contingency with that next-attempt time, and each such company adds one
                        // line.
                        if (!string.IsNullOrEmpty(tempoStrVerificacao))
                            LinhasCont = LinhasCont + tempoStrVerificacao + " para a empresa " + emp.Emp_Codigo + " \n";

                    }
                    if (!contingencyFoced.Equals(""))
                    {
                        // Cutting one character drops the trailing comma, so "1,3," is shown as
                        // "1,3".
                        msg = "WSLinear em modo de contingência forçado devido a configuração do parâmetro PDV_NFCE_FORCAR_CONTINGENCIA, este modo é usado para situações específicas,\ncomo por exemplo parada programada da SEFAZ e tem como objetivo a redução da geração de arquivos pendentes, evitando inutilizações e cancelamentos excessivos de NFC-e.\nEmpresas: " + Util.Left(contingencyFoced, contingencyFoced.Length - 1);
                        pic.Visible = true;
                    }
                    else
                    {
                        // Forced contingency on any company hides these automatic lines, including
                        // those for other companies.
                        if (!LinhasCont.Equals(""))
                        {
                            msg = "O modo de contingência automático serve para evitar a geração excessiva de arquivos pendentes, o que acarreta no aumento do número de inutilizações e cancelamentos de NFCe.\nUma nova tentativa de transmissão será realizada, caso seja efetuada normalmente o sistema sairá do modo de contingência\nPróxima Tentativa: " + LinhasCont;
                            pic.Visible = true;
                        }
                    }

                    #endregion
                }
                else
                {

                    #region "Verifica parametro forçado de contingencia"

                    // For a single company the forced check comes first, and the automatic lookup
                    // runs only when forced contingency is off.
                    if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_FORCAR_CONTINGENCIA", true, empresa)) == 2)
                    {
                        msg = "WSLinear em modo de contingência forçado devido a configuração do parâmetro PDV_NFCE_FORCAR_CONTINGENCIA, este modo é usado para situações específicas,\ncomo por exemplo parada programada da SEFAZ e tem como objetivo a redução da geração de arquivos pendentes, evitando inutilizações e cancelamentos excessivos de NFC-e." + $"\nEmpresa: {empresa} ";
                        pic.Visible = true;
                    }
                    else
                    {
                        //Modo contigencia automatica
                        tempoStrVerificacao = DBHelper.LerNome("wslinear_cxlive", string.Format("dt_contigenciaAuto <> '' and loja = {0}", empresa), "dt_contigenciaAuto", "C");

                        if (!string.IsNullOrEmpty(tempoStrVerificacao))
                            LinhasCont += $"{tempoStrVerificacao} para a empresa{empresa} \n";

                        if (!LinhasCont.Equals(""))
                        {
                            msg = "O modo de contingência automático serve para evitar a geração excessiva de arquivos pendentes, o que acarreta no aumento do número de inutilizações e cancelamentos de NFCe.\nUma nova tentativa de transmissão será realizada, caso seja efetuada normalmente o sistema sairá do modo de contingência\nPróxima Tentativa: " + LinhasCont;
                            pic.Visible = true;
                        }
                    }
                    #endregion
                }

                // THDWsLinear sets this from the last reply, and it replaces any message built
                // above, whatever empresa was given.
                if (Cont_Forcar_Temporario)
                {
                    msg = "O modo de contingência automático serve para evitar a geração excessiva de arquivos pendentes, o que acarreta no aumento do número de inutilizações e cancelamentos de NFCe.\nUma nova tentativa de transmissão será realizada, caso seja efetuada normalmente o sistema sairá do modo de contingência\nPróxima Tentativa: " + Cont_TempororizadorContingencia.ToString("dd/MM/yyyy HH:mm:ss");
                    pic.Visible = true;
                }

                tp.SetToolTip(pic, msg);
                return true;
            }
            catch (Exception)
            {
                // On an exception the tooltip keeps its old text, and the icon stays hidden or
                // shown depending on where the exception arose.
                return false;
            }
        }

        //carrega a config do WsLinear
        public static ConfigWSLinear CarregarConfigWS()
        {
            // A new service object is created on each call, and processarConsutlasSG calls this
            // before every request.
            var configuracaoService = new EvneNex.Services.ConfiguracaoService();
            return configuracaoService.CarregarConfiguracaoWS();
        }

        /// <summary>Envia parâmetros e XML que serão processados no WSLinear</summary>
        /// <param name="data">Dicionário que deve conter obrigatoriamente os dados TipoArquivo(string) e xml(string)</param>
        /// <param name="objRetorno">Retorno do processamento</param>
        /// <returns>TRUE caso o processamento realizado com sucesso</returns>
        public static bool processarConsutlasSG(Dictionary<string, object> data, ref object objRetorno, ref object retWS, string StrController = "ConsultasSG", string _routeController = "")
        {
            String wsLinearHostAddress = "";
            var cfg = CarregarConfigWS();
            // Without a configuration the host stays empty.
            if (cfg != null)
                wsLinearHostAddress = cfg.HostAddress;

            var url = wsLinearHostAddress;
            var json = Newtonsoft.Json.JsonConvert.SerializeObject(data);
            byte[] postData = Encoding.UTF8.GetBytes(json);
            var strUrl = "";
            // A custom route is appended to the host as given. Otherwise the path comes from the
            // controller name, so the default becomes the host plus "/api/ConsultasSG/upload".
            if (!string.IsNullOrEmpty(_routeController))
                strUrl = String.Format("{0}" + _routeController, url);
            else
                strUrl = String.Format("{0}/api/" + StrController + "/upload", url);

            // This sits outside the try block, so an address the Uri constructor rejects throws to
            // the caller, and THDWsLinear catches it as a failure.
            Uri uri = new Uri(strUrl);

            string postMessage = "";

            // Each request first waits 100 ms on the calling thread.
            System.Threading.Thread.Sleep(100);
            String strRetorno = WRequest(uri, postData, "application/json", "POST", ref postMessage);
            // Both the reply body and postMessage must be present. An empty string or the text
            // "null" in either one counts as a failure and leaves both ref results unchanged.
            if (strRetorno == "" || strRetorno == "null" || postMessage == "" || postMessage == "null")
                return false;
            else
            {
                try
                {
                    // If the TipoArquivo key is missing, a KeyNotFoundException is thrown, logged
                    // and turned into false.
                    var strTipoArquivo = data["TipoArquivo"];
                    // Only the status reply is read back; the other types leave both results as
                    // they were.
                    if (Convert.ToString(strTipoArquivo) == "WS_STATUSOPERACIONAL")
                    {
                        retWS = Newtonsoft.Json.JsonConvert.DeserializeObject<retWSConsultaStatusOperarcional>(strRetorno);
                        objRetorno = retWS;
                    }
                    return true;
                }
                catch (Exception ex)
                {
                    // A parse error here makes the call fail even though the request itself went
                    // through; the log adds the stack trace and the base directory.
                    Util.CriarLog("Erro: " + ex.Message + " / Linha: " + ex.StackTrace + " / PATH: " + RetornaDiretorioBase(), "clsGeralPainel", "ProcessarConsultaSG");
                    return false;
                }
            }
        }

    }
}
