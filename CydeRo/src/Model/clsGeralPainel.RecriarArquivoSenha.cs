/*
 * Rebuilds the local XML file and database record for one NFC-e row according to its stored
 * status, and also holds a daily password check. RecriarArquivoXML first picks an output path from
 * the status. For rows that carry a key it queries that key, then rebuilds the XML from the reply
 * or from the row and saves it through clsRecriar.RecriarXMLMYSQL, optionally writing a separate
 * cancellation file. Inutilização rows are sent to the web service and the reply is saved, while
 * contingency and rejection rows are stored with empty XML. SenhaLinear compares typed input
 * against a password of the day from a COM component.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe;
using TaltaBex.Model;
using RenveLio;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using System;
using System.Windows.Forms;
using System.Xml;
using CydeRo.Services;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        /// <summary>
        /// StrPathFile is overwritten at several steps, so on return it holds the last path chosen
        /// or written. For example, with strPath "C:\x", key K and ExtensaoCaixa ".1", an
        /// authorized row ends as "C:\x\NFeK-procNFe.xml.1", unless a cancellation file is written
        /// afterwards.
        /// </summary>
        public static void RecriarArquivoXML(WSRow row, string ExtensaoCaixa, string strPath, ref string StrPathFile, bool RecriarCancelado = true)
        {
            try
            {
                // Declared dynamic because WsConsultarChaveNFCe replaces it by ref and its RetXML
                // member is read late-bound.
                dynamic xDocumento = "";
                string retXML = "";

                clsRecriar RF = new clsRecriar();
                object xCscId = null;
                string OutPutMessage = "";
                string strChaveNFe = row.StrChaveNFe;

                // Convert.ToInt32 turns a null reading into 0, and a stored 0 is then treated as
                // ambiente 1.
                int iTipoAmb = Convert.ToInt32(DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor"));
                if (iTipoAmb == 0)
                    iTipoAmb = 1;

                // Rows without a layout are rebuilt as layout 4.00.
                if (string.IsNullOrEmpty(row.LayoutNFCe))
                    row.LayoutNFCe = "4.00";

                #region MONTAR XML RESPONSE
                // First guess at the file name from the status. For keyed statuses it may be
                // replaced below, depending on the reply to the key query.
                if (row.nStatus == (int)WSStatus.Autorizacao)
                {
                    StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-procNFe.xml" + ExtensaoCaixa;
                }
                else if (row.nStatus == (int)WSStatus.Cancelamento)
                {
                    StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-CancNFe.xml" + ExtensaoCaixa;
                }
                else if (row.nStatus == (int)WSStatus.Pendente)
                {
                    StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-Pendente.xml" + ExtensaoCaixa;
                }
                else if (row.nStatus == (int)WSStatus.Inutilizacao)
                {
                    // Inutilização files are named by protocol when the row has one, otherwise by
                    // key.
                    if (!string.IsNullOrEmpty(row.StrProtocoloNFCe))
                        StrPathFile = strPath + @"\NFe" + row.StrProtocoloNFCe + "-InutNFe.xml" + ExtensaoCaixa;
                    else
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-InutNFe.xml" + ExtensaoCaixa;
                }
                else if (row.nStatus == (int)WSStatus.Denegado)
                {
                    StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-DenegNFe.xml" + ExtensaoCaixa;
                }
                else
                {
                    // Any other status falls back to Pendente or ContOff, depending on the row's
                    // file type.
                    if (row.iTipoArq == (int)EvneNex.Enum.ClasseEnum.TipoArq.Pendente)
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-Pendente.xml" + ExtensaoCaixa;
                    else
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-ContOff.xml" + ExtensaoCaixa;
                }

                // Only these four statuses query the key. Inutilização, contingency and rejection
                // are handled by the separate blocks further down.
                if (row.nStatus == (int)WSStatus.Cancelamento || row.nStatus == (int)WSStatus.Autorizacao || row.nStatus == (int)WSStatus.Pendente || row.nStatus == (int)WSStatus.Denegado)
                {
                    retConsSitNFe sit;
                    WsConsultarChaveNFCe(row.nCaixa, row.nLojaNFCe, row.StrChaveNFe, out sit, ref xDocumento, row.lNumNFCe, row.iSerieNFCe, row.lNRV, row.strDataRec, row.idregistro, row.iTipoArq);

                    // A null reply or null cStat leaves retXML empty, so the rebuild below starts
                    // from nothing.
                    if (sit?.cStat != null)
                    {
                        // These codes and the next group reuse the XML returned by the query and
                        // only differ in the file suffix. Any other code clears retXML.
                        if (sit.cStat == 100 || sit.cStat == 150)
                        {
                            retXML = xDocumento.RetXML;
                            StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-procNFe.xml" + ExtensaoCaixa;
                        }
                        else if (sit.cStat == 110 || sit.cStat == 205 || sit.cStat == 301 || sit.cStat == 302 || sit.cStat == 303)
                        {
                            retXML = xDocumento.RetXML;
                            StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-DenegNFe.xml" + ExtensaoCaixa;
                        }
                        else
                            retXML = "";
                    }
                    else
                        retXML = "";

                    string Arquivo = "";

                    // For these two codes the XML is rebuilt from the serialized protNFe of the
                    // reply instead of from xDocumento.
                    if (sit?.cStat != null && (sit.cStat == 101 || sit.cStat == 128))
                    {
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-procNFe.xml" + ExtensaoCaixa;

                        try
                        {
                            retXML = Util.Serializar(sit.protNFe).InnerXml;
                            // Both XML declaration forms are stripped so the fragment can be
                            // embedded in the rebuilt document.
                            retXML = retXML.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                            retXML = retXML.Replace("<?xml version=\"1.0\"?>", "");

                            RF.RecriarXMLMYSQL(ref strChaveNFe, ref xCscId, ref OutPutMessage, row.nLojaNFCe.ToString(), row.nCaixa.ToString(), row.iSerieNFCe.ToString(), row.lNumNFCe.ToString(), row.lNRV.ToString(), false, row.strDataRec, row.strDataRec, row.LayoutNFCe, iTipoAmb, StrPathFile, retXML, row.idregistro, false);
                        }
                        catch (Exception ex)
                        {
                            throw;
                        }

                        // The cancellation file is written from the query reply, and StrPathFile
                        // then points to it instead of the procNFe file.
                        if (RecriarCancelado && xDocumento != null)
                        {
                            Arquivo = "NFe" + strChaveNFe + "-CancNFe.xml" + ExtensaoCaixa;
                            Util.SalvarXML(xDocumento.RetXML, strPath + @"\" + Arquivo);
                            StrPathFile = strPath + @"\" + Arquivo;
                        }
                    }
                    else
                    {
                        // Other codes rebuild the authorization protocol tag from row data into
                        // retXML. The bool result is not used here.
                        clsRecriar.RecriarTagProtocoloXML(WSStatus.Autorizacao, row, ref retXML);

                        RF.RecriarXMLMYSQL(ref strChaveNFe, ref xCscId, ref OutPutMessage, row.nLojaNFCe.ToString(), row.nCaixa.ToString(), row.iSerieNFCe.ToString(), row.lNumNFCe.ToString(), row.lNRV.ToString(), false, row.strDataRec, row.strDataRec, row.LayoutNFCe, iTipoAmb, StrPathFile, retXML, row.idregistro, false);

                        // The cancellation file is only written when the cancellation tag could be
                        // rebuilt from the row.
                        if (RecriarCancelado && clsRecriar.RecriarTagProtocoloXML(WSStatus.Cancelamento, row, ref retXML))
                        {
                            Arquivo = "NFe" + strChaveNFe + "-CancNFe.xml" + ExtensaoCaixa;
                            Util.SalvarXML(retXML, strPath + @"\" + Arquivo);
                            StrPathFile = strPath + @"\" + Arquivo;
                        }
                    }
                }

                if (row.nStatus == (int)WSStatus.Inutilizacao)
                {
                    // Reset because this branch does not use the key query.
                    xDocumento = "";

                    var process = new WSProcessosService(new WebRequestService());

                    // Requests a one-number range (NumINI equals NumFIM) dated now, with an empty
                    // reason.
                    InutilizacaoDto inut = new InutilizacaoDto
                    {
                        Caixa = row.nCaixa,
                        Loja = row.nLojaNFCe,
                        SerieNFCe = row.iSerieNFCe.ToString(),
                        NumINI = row.lNumNFCe,
                        NumFIM = row.lNumNFCe,
                        Data = DateTime.Now,
                        MotivoInut = "",
                        ChaveNFCe = strChaveNFe
                    };


                    TopWsResponseDto<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe> obj = process.InutilizarFaixaXML(inut);

                    if (obj != null)
                    {
                        int Status = 0;
                        try
                        {
                            // If the reply or its infInut is missing, the exception is swallowed
                            // and Status stays 0, so no case below matches and nothing is saved.
                            Status = Convert.ToInt32(obj.Response.infInut.cStat);
                        }
                        catch (Exception ex)
                        {

                        }

                        // Only these three codes produce a file. Other codes end the method
                        // without saving anything.
                        switch (Status)
                        {
                            case 102:
                            case 206:
                            case 563:
                                {
                                    string xmlResponse = obj.Xml;
                                    string Arquivo = "";

                                    // With a protocol number in the reply, the raw reply is saved
                                    // under that number. Otherwise the tag is rebuilt from the row
                                    // and the file is named by key.
                                    if (obj?.Response != null && obj.Response.infInut != null && !string.IsNullOrEmpty(obj.Response?.infInut?.nProt))
                                    {
                                        Arquivo = "NFe" + obj.Response.infInut.nProt + "-InutNFe.xml" + ExtensaoCaixa;

                                        EvneNex.Util.SalvarXML(xmlResponse, strPath + @"\" + Arquivo);
                                    }
                                    else
                                    {
                                        if (clsRecriar.RecriarTagProtocoloXML(WSStatus.Inutilizacao, row, ref xmlResponse))
                                        {
                                            if (!string.IsNullOrEmpty(xmlResponse))
                                            {
                                                Arquivo = "NFe" + strChaveNFe + "-InutNFe.xml" + ExtensaoCaixa;

                                                EvneNex.Util.SalvarXML(xmlResponse, strPath + @"\" + Arquivo);
                                            }
                                        }
                                    }

                                    break;
                                }
                        }
                    }
                    else throw new ArgumentException("Não foi possível obter a resposta da rota de inutilização.");
                }

                if (row.nStatus == (int)WSStatus.Contingencia || row.nStatus == (int)WSStatus.Rejeicao)
                {
                    // Same Pendente/ContOff choice as the fallback above.
                    if (row.iTipoArq == (int)EvneNex.Enum.ClasseEnum.TipoArq.Pendente)
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-Pendente.xml" + ExtensaoCaixa;
                    else
                        StrPathFile = strPath + @"\NFe" + row.StrChaveNFe + "-ContOff.xml" + ExtensaoCaixa;

                    // ATUALIZA A NFCE NO BANCO DE DADOS
                    RF.RecriarXMLMYSQL(ref strChaveNFe, ref xCscId, ref OutPutMessage, row.nLojaNFCe.ToString(), row.nCaixa.ToString(), row.iSerieNFCe.ToString(), row.lNumNFCe.ToString(), row.lNRV.ToString(), false, row.strDataRec, row.strDataRec, row.LayoutNFCe, iTipoAmb, StrPathFile, "", row.idregistro, true);
                }
                #endregion
            }
            catch (Exception ex)
            {
                // Logs the message and stack trace, then rethrows so callers still receive the
                // failure.
                Util.CriarLog("Falha ao exportar XML: " + ex.Message + " / " + ex.StackTrace, "clsGeralPainel", "RecriarArquivoXML");
                throw;
            }
        }

        /// <summary>
        /// Returns true only when the entered text matches today's password, ignoring case. A
        /// cancelled dialog or a wrong entry returns false, the latter after an error message.
        /// </summary>
        public static bool SenhaLinear()
        {
            try
            {
                // Creates the COM component late-bound by ProgID, so its members are resolved at
                // run time.
                dynamic Seguranca = Microsoft.VisualBasic.Interaction.CreateObject("LinearSeguranca.clsInicializa");

                // Formatting and reconverting the date passes today's date with no time part.
                string SenhaDoDia = Seguranca.Licenca.SenhaLinear(Convert.ToDateTime(DateTime.Now.ToString("dd-MM-yyyy")));

                string Informacao = "Para Continuar, é necessário informar a Senha Linear. A senha é obrigatória.";
                string Titulo = "WSLinear";
                string SenhaDigitada = "";
                // On machines whose name contains "desenv" in any case, the password is prefilled
                // and shown in the title.
                if (Environment.MachineName.ToLower().IndexOf("desenv") >= 0)
                {
                    SenhaDigitada = SenhaDoDia;
                    Titulo += " " + SenhaDoDia;
                }

                // A prefilled value short-circuits the condition, so the dialog is skipped.
                // Otherwise the dialog must end with OK.
                if (SenhaDigitada != "" || InputBox(Titulo, Informacao, ref SenhaDigitada, true) == DialogResult.OK)
                {
                    // An empty entry confirmed with OK only matches if the day's password is also
                    // empty.
                    if (SenhaDigitada.ToLower() == SenhaDoDia.ToLower())
                        return true;
                    else
                        MessageBox.Show("Atenção, a Senha Linear digitada não é válida!", "WSLinear", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
