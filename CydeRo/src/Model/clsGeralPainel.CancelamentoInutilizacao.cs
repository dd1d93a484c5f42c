/*
 * Builds NFC-e service requests for cancelation, number-range voiding and pending contingency
 * processing, and handles numbering gaps. Each request method fills a string dictionary of fields
 * and passes it to processarConsutlasSG with the "WsNFCe" service, which fills the caller's ref
 * result objects. When a single-number void comes back with status 241, ProcessarSaltoUtilizado
 * searches logged XMLs for that number, copies the first one found into the store's pending folder
 * and calls WsProcessarPendentes. InutilizarSalto runs on a background task, reprocessing gaps day
 * by day for one month, writing the gap report and refreshing the grid on the form's thread.
 */
namespace CydeRo.Model
{
    using VelleTo;
    using RenveLio;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Threading;
    using EvneNex;
    using EvneNex.Model;

    public partial class clsGeralPainel
    {
        /// <summary>
        /// The result is true whenever the request is sent without an exception, whatever the
        /// service answered; the answer itself comes back in retEnvEvento and retWS.
        /// </summary>
        public static bool WsCancelarNFCe(int nCaixa, int nLojaNFCe, string StrChaveNFe, string StrProtocoloNFCe, ref object retEnvEvento, ref object retWS, long lNRV, int userCancelation, int reasonCancelation, int CancelSubst = 0)
        {
            try
            {
                // Fields used only for voiding, such as the series, year and number range, are
                // sent as empty strings so the request carries the same keys as the other request
                // types.
                Dictionary<string, string> inputModel = new Dictionary<string, string>
                {
                    { "XMLEnvio", "" },
                    { "Caixa", nCaixa.ToString() },
                    { "Loja", nLojaNFCe.ToString() },
                    { "XMLTagLinear", "" },
                    { "TipoArquivo", "XML_CANCELARNFCE" },
                    { "ChaveNFCe", StrChaveNFe },
                    { "ProtocoloNFCe", StrProtocoloNFCe },
                    { "SerieNFCe", "" },
                    { "Ano", "" },
                    { "NumINI", "" },
                    { "NumFIM", "" },
                    { "MotivoInut", "" },
                    { "RV", lNRV.ToString() },
                    { "CancelSubst", CancelSubst.ToString() },
                    { "iTipoArq", "1" },
                    { "UsuarioCancelamento", userCancelation.ToString() },
                    { "MotivoCancelamento", reasonCancelation.ToString() }
                };
                
                // Any exception here, including one thrown from the service call, is swallowed and
                // reported only as a false return.
                processarConsutlasSG(inputModel, ref retEnvEvento, ref retWS, "WsNFCe", "");

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// The Obsolete attribute's true flag makes any call to this method a compile error, so the
        /// body below is kept but cannot be reached from compiled callers.
        /// </summary>
        [Obsolete("Método descontinuado, utilizar método IWSProcessosService.InutilizarFaixa() ao invés deste.", true)]
        public static void WsInutilizaFaixaNFCe(int nCaixa, int nLojaNFCe, int iSerieNFCe, long lNumNFCeINI, long lNumNFCeFIM, ref object retorno, ref object retWS, string strChaveNFCe, string MotivoInutilizacao = "")
        {
            try
            {
                // An empty or null reason is replaced by a fixed text before it is trimmed and has
                // its accents removed.
                if (string.IsNullOrEmpty(MotivoInutilizacao))
                    MotivoInutilizacao = "Falha na sequencia de numeracao";

                // The year field holds only the last two digits of the current year, taken from
                // the four-digit year text.
                Dictionary<string, string> inputModel = new Dictionary<string, string>
                {
                    { "XMLEnvio", "" },
                    { "Caixa", nCaixa.ToString() },
                    { "Loja", nLojaNFCe.ToString() },
                    { "XMLTagLinear", "" },
                    { "TipoArquivo", "XML_INUTILIZARNFCE" },
                    { "ChaveNFCe", strChaveNFCe },
                    { "SerieNFCe", iSerieNFCe.ToString() },
                    { "Ano", DateTime.Now.Year.ToString().Substring(2, 2) },
                    { "NumINI", lNumNFCeINI.ToString() },
                    { "NumFIM", lNumNFCeFIM.ToString() },
                    { "MotivoInut", Util.RemoverAcentos(MotivoInutilizacao.Trim()) }
                };

                // Exceptions are swallowed, so retorno keeps whatever value it had when the
                // post-processing below runs.
                processarConsutlasSG(inputModel, ref retorno, ref retWS, "WsNFCe", "");


            }
            catch (Exception)
            {
            }

            if (retorno != null)
            {
                // Only a void of exactly one number whose answer has status 241 triggers the
                // search for a matching XML; the numbers are compared as text.
                if (lNumNFCeINI.ToString() == lNumNFCeFIM.ToString() && ((dynamic)retorno).infInut.cStat == 241)
                {
                    // The outcome of the search is appended to the answer's xMotivo on a new line,
                    // so the caller sees whether a matching XML was queued.
                    if (ProcessarSaltoUtilizado(nLojaNFCe, nCaixa.ToString("000"), lNumNFCeINI))
                    {
                        dynamic infInut = ((dynamic)retorno).infInut;
                        infInut.xMotivo += "\nXML faltante enviado para a fila de processamento";
                    }
                    else
                    {
                        dynamic infInut = ((dynamic)retorno).infInut;
                        infInut.xMotivo += "\nArquivo XML faltante não encontrado nos últimos 3 meses";
                    }
                }
            }
        }

        /// <summary>
        /// Verificar se exite algum XML processado com o numero da NFC-e no começo da inutilizacao para incluir o status de uso na tabela VELLETO_LOG_TRANSMISSAO_NFE
        /// </summary>
        /// <param name="loja"></param>
        /// <param name="numNFCe"></param>
        /// <returns></returns>
        public static bool ProcessarSaltoUtilizado(int loja, string caixa, long numNFCe)
        {
            // i counts the months searched and bOK records whether a file was found; false is
            // returned when nothing is found or an exception occurs.
            int i = 0;
            bool bOK = false;

            try
            {
                // Destination folder under the base directory, with the store number padded to
                // three digits.
                string pathDestino = $"{clsGeralBM.RetornaDiretorioBaseINI()}CYDERO\\NFCe\\PendenteProcessamento\\LJ{loja.ToString("000")}";
                Util.CriarLog("Pasta pendente processamento: " + pathDestino, "clsGeralPainel", "ProcessarSaltoUtilizado", false, false, false, false, TipoLog.WSlinear);

                // Starts from the current month; each pass of the while loop moves back one month
                // while keeping the current year.
                int mes = int.Parse((Convert.ToDateTime(DateTime.Now)).ToString("MM"));

                // i runs from 0 to 3, so the search covers four months: the current one and up to
                // three before it.
                while (i <= 3)
                {
                    // Every day of the month is queried, using that month's length in the current
                    // year.
                    for (int dia = 1; dia <= Convert.ToInt32(DateTime.DaysInMonth(DateTime.Now.Year, mes)) && !bOK; dia++)
                    {
                        DateTime dtProcessamento = Convert.ToDateTime(DateTime.Now.Year.ToString() + "-" + mes.ToString("00") + "-" + dia.ToString("00"));

                        // Looks up logged XML files for this store, day and register that match
                        // the NFC-e number.
                        List<FileInfo> xmlStorageList = Util.LocalizarXMLLOGs(loja, dtProcessamento, int.Parse(caixa), 0, numNFCe);

                        if (xmlStorageList != null && xmlStorageList.Count > 0)
                        {
                            foreach (FileInfo xmlStorage in xmlStorageList)
                            {
                                //Busca dados pelo XML para pegar chave e para criar sequencia
                                string strXMLNFCe = xmlStorage.Name;
                                Util.CriarLog("Arquivo encontrado: " + strXMLNFCe, "clsGeralPainel", "ProcessarSaltoUtilizado", false, false, false, false, TipoLog.WSlinear);

                                if (xmlStorage.Extension == ".xml")
                                {
                                    // The expression reduces to the position of the first dot, so
                                    // for a file named 123.xml and register 005 the new name is
                                    // 123.xml.005.
                                    int index = strXMLNFCe.Length - (strXMLNFCe.Length - strXMLNFCe.IndexOf("."));
                                    strXMLNFCe = strXMLNFCe.Substring(0, index) + ".xml." + caixa;
                                }

                                // A file is skipped when a file with the renamed name is
                                // already in the pending folder.
                                if (!File.Exists($"{pathDestino}\\{strXMLNFCe}"))
                                    File.Copy(xmlStorage.FullName, $"{pathDestino}\\{strXMLNFCe}");

                                // The first matching file ends the whole search: it is copied, the
                                // pending queue is processed once, and true is returned without
                                // looking at the other files.
                                bOK = true;

                                object retorno = null;
                                object retWS = null;
                                WsProcessarPendentes(ref retorno, ref retWS, "XML_PROCESSAR_PEND_PROC", "");
                                return bOK;
                            }
                        }
                    }

                    mes -= 1;
                    i += 1;
                }

            }
            catch (Exception ex)
            {
                // Failures are only logged, and the false value of bOK is returned.
                Util.CriarLog("Falha ao encontrar arquivo Salto: " + ex.Message + " / " + ex.StackTrace, "clsGeralPainel", "ProcessarSaltoUtilizado", false, false, false, false, TipoLog.WSlinear);
            }

            return bOK;
        }

        /// <summary>
        /// Requests processing of pending contingency documents with a fixed register "000" and
        /// store "1", passing the filiais text through unchanged; the result is true unless an
        /// exception is thrown.
        /// </summary>
        public static bool WsProcessarCont_Pend(ref object retorno, ref object retWS, string filiais = "")
        {
            try
            {
                Dictionary<string, string> inputModel = new Dictionary<string, string>
                {
                    { "XMLEnvio", "" },
                    { "Caixa", "000" },
                    { "Loja", "1" },
                    { "TipoArquivo", "XML_PROCESSAR_CONT_PEND" },
                    { "XMLTagLinear", "" },
                    { "ChaveNFCe", "" },
                    { "SerieNFCe", "" },
                    { "Ano", "" },
                    { "NumINI", "" },
                    { "NumFIM", "" },
                    { "MotivoInut", "Falha na sequencia de numeracao" },
                    { "ValidaEmp", "1" },
                    { "Filiais", filiais }
                };

                processarConsutlasSG(inputModel, ref retorno, ref retWS, "WsNFCe", "");

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Because this method is async void, callers cannot await it; the work runs on a
        /// thread-pool task and the wait message is closed after the task ends.
        /// </summary>
        public static async void InutilizarSalto(EvneNex.Model.WSLacuna lacuna, bool ExibirMensagem, string pathStorage, bool exportBox, System.Windows.Forms.DataGridView dtgSaltos, System.Windows.Forms.Form form, bool aguarde = true, string mesAno = "")
        {
            await System.Threading.Tasks.Task.Run(() =>
            {
                DateTime now = DateTime.Now;
                int year = now.Year;
                int mes = 0;
                // mesAno is read as the month before the dash and a two-digit year after it, which
                // is added to 2000; without it, the month before today is used.
                if (!string.IsNullOrEmpty(mesAno))
                {
                    mes = Convert.ToInt32(mesAno.Substring(0, mesAno.IndexOf("-")));
                    year = 2000 + Convert.ToInt32(mesAno.Substring(mesAno.IndexOf("-") + 1));
                }
                else
                {
                    mes = now.AddMonths(-1).Month;
                    year = now.AddMonths(-1).Year;
                }

                int mesEscolhido = mes;
                // dtIni and dtFim are the first and last day of the chosen month.
                DateTime dtIni = Convert.ToDateTime(year.ToString() + "-" + mes.ToString("d2") + "-01");
                DateTime dtFim = Convert.ToDateTime(year.ToString() + "-" + mes.ToString("d2") + "-" + DateTime.DaysInMonth(year, Convert.ToDateTime(year.ToString() + "-" + mes.ToString("d2") + "-01").Month));

                // The day-by-day gap processing is skipped only when aguarde is true and the form
                // reports that no Invoke is needed.
                if ((aguarde && form.InvokeRequired) || !aguarde)
                {
                    while (dtIni <= dtFim)
                    {
                        // Each day of the chosen month is reprocessed separately for the gap's
                        // store and register.
                        clsWSNFCe.ProcessarFalhaSequencia(lacuna.nLojaNFCe, dtIni.ToString("yyyy-MM-dd"), lacuna.nCaixa, 0);

                        dtIni = dtIni.AddDays(1);
                    }
                }

                // The report step follows the same condition, but depends on exportBox.
                if ((exportBox && form.InvokeRequired) || !exportBox)
                {
                    // The report date combines the chosen year with the month before today, not
                    // the chosen month; the spreadsheet is copied into the application's Report
                    // folder, overwriting any existing file, and the data set is also written as
                    // XML.
                    DataSet ds = clsWSNFCe.GetFechamentoSalto(3, Convert.ToDateTime(year.ToString() + "-" + now.AddMonths(-1).Month.ToString("d2") + "-01"), pathStorage);
                    System.IO.File.Copy(pathStorage + "\\FechamentoSalto.xlsx", System.Windows.Forms.Application.StartupPath + "\\Report\\FechamentoSalto.xlsx", true);
                    ds.WriteXml(pathStorage + "\\FechamentoSalto.xml");
                }

                // The grid is refreshed through form.Invoke when called from the background
                // thread, so its controls are updated on the thread that owns the form.
                if (form.InvokeRequired)
                {
                    form.Invoke(new Action(() =>
                    {
                        //Listar grid
                        clsWSNFCe.GerenciarSequenciaNFCe(lacuna.nLojaNFCe, $"{year}-{(mesEscolhido).ToString("d2")}-01");
                    }
                    ));
                }
                else
                {
                    //Listar grid
                    clsWSNFCe.GerenciarSequenciaNFCe(lacuna.nLojaNFCe, $"{year}-{(mesEscolhido).ToString("d2")}-01");
                }

                // Holds the task for two more seconds before it completes and the wait message can
                // close.
                Thread.Sleep(2000);
            });

            // The wait message the caller opened closes once the work ends.
            if (aguarde)
                MensagemAguardeClose();
        }
    }
}
