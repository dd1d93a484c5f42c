/*
 * Recreates and retrieves NFCe/CFe XML files and sends maintenance requests, passing most work to
 * processarConsutlasSG and other helpers of this partial class. WsRecriarXML packs one note's
 * identifiers into a string dictionary tagged "XML_RECRIAR" and sends it on the "WsNFCe" channel,
 * and RecriarXML_Manual calls it only after checking the fiscal period, the rejection code and the
 * note status. RecuperarXML_BD reads Base64 XML columns from a monthly table chosen by each
 * record's date. It checks signature and protocol and collects the XMLs as FileParameter items in
 * the caller's objRetorno. For a cancelled note it also attaches the authorized XML, rebuilding it
 * on disk when the stored copy is unusable. WsProcessarManutencaoRegistros turns a maintenance
 * type into a method name and channel for the same dispatcher.
 */
using System;
using System.Net.Http;
using System.Xml;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using EvneNex;
using EvneNex.Model;
using System.Data;
using Newtonsoft.Json.Linq;

namespace CydeRo.Model
{
    public partial class clsGeralPainel
    {
        #region NFCe

        public static bool ValidaSefazMensagem(Int32 nLojaNFCe)
        {
            string strMensagem = "";

            // WsStatusWS fills strMensagem through its ref parameter and gets the store number to
            // query.
            if (!WsStatusWS(ref strMensagem, nLojaNFCe))
            {
                return true;
            }
            return true;
        }

        /// <summary>
        /// Every argument is turned into a string entry of the request; fields this call does not
        /// use (XMLEnvio, Ano, NumFIM and others) are still sent as empty strings. For example,
        /// lNumNFCe 123 goes out as NumINI "123" with NumFIM "".
        /// </summary>
        public static bool WsRecriarXML(Int32 nCaixa, Int32 nLojaNFCe, Int32 iSerieNFCe, Int64 lNumNFCe, string StrChaveNFe, Int32 iTipoArq, ref string strRetorno, Int64 lNRV, string strData, string Str_xmlProt = "", Int64 idregistro = 0)
        {
            var strMensagem = "";

            try
            {
                Dictionary<string, string> dicParam = new Dictionary<string, string>();
                object WSCons = null;
                object retorno = null;

                dicParam.Add("XMLEnvio", "");
                dicParam.Add("Caixa", nCaixa.ToString());
                dicParam.Add("Loja", nLojaNFCe.ToString());
                dicParam.Add("XMLTagLinear", "");
                dicParam.Add("TipoArquivo", "XML_RECRIAR");
                dicParam.Add("ChaveNFCe", StrChaveNFe);
                dicParam.Add("ProtocoloNFCe", "");
                dicParam.Add("SerieNFCe", iSerieNFCe.ToString());
                dicParam.Add("Ano", "");
                dicParam.Add("NumINI", lNumNFCe.ToString());
                dicParam.Add("NumFIM", "");
                dicParam.Add("MotivoInut", "");
                dicParam.Add("iTipoArq", iTipoArq.ToString());
                dicParam.Add("RV", lNRV.ToString());
                dicParam.Add("strData", strData);
                dicParam.Add("Str_xmlProt", Str_xmlProt);
                dicParam.Add("idregistro", idregistro.ToString());

                // WSCons and retorno start as null and are filled by the dispatcher through ref;
                // only retorno is read afterward.
                processarConsutlasSG(dicParam, ref WSCons, ref retorno, "WsNFCe", "");

                // Erros is looked up at runtime through dynamic, so a result object without that
                // member throws and ends in the catch with false. A null Erros differs from "" and
                // is copied into strRetorno as null.
                if (((dynamic)retorno) != null && ((dynamic)retorno).Erros != "")
                {
                    strRetorno = ((dynamic)retorno).Erros;
                }

                // Errors reported by the service still return true, so callers must look at
                // strRetorno to tell success from a reported error.
                return true;
            }
            catch (Exception ex)
            {
                // Any exception from the request or from the dynamic lookup gives false and leaves
                // strRetorno as it was.
                return false;
            }
        }

        public static bool RecriarXML_Manual(Int32 nCaixa, Int32 nLojaNFCe, Int32 iSerieNFCe, Int64 lNumNFCe, string StrChaveNFe, Int32 iTipoArq, Int64 lNRV, string strDataRec, int nStatus, int ncStat, long idregistro, ref string strRetorno)
        {
            // Convert.ToDateTime runs outside any try block, so an unparseable strDataRec throws
            // to the caller instead of returning false.
            if (EvneNex.Util.PossuiFechamentoFiscal(nLojaNFCe, Convert.ToDateTime(strDataRec), false))
            {
                // Each message starts with a newline and the note number, so repeated calls with
                // the same strRetorno build up one line per refused note.
                strRetorno += "\n" + lNumNFCe.ToString() + " - Período com Fechamento Fiscal (Necessário Reabrir o Mês no DorvaTro)";
                return false;
            }

            if (EvneNex.Model.clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(ncStat))
            {
                strRetorno += "\n" + lNumNFCe.ToString() + " - Código de Rejeição " + ncStat + " não permite processamento";
                return false;
            }

            // Only contingency, rejection and pending notes are sent for recreation; any other
            // status does nothing and still returns true.
            if ((nStatus == (int)WSStatus.Contingencia) ||
                (nStatus == (int)WSStatus.Rejeicao) ||
                (nStatus == (int)WSStatus.Pendente))
            {
                // The result of WsRecriarXML is not checked; service errors arrive only as text
                // appended to strRetorno.
                WsRecriarXML(nCaixa, nLojaNFCe, iSerieNFCe, lNumNFCe, StrChaveNFe, iTipoArq, ref strRetorno, lNRV, strDataRec, "", idregistro);
            }
            return true;
        }

        public static bool RecuperarXML_BD(ref object objRetorno, object WSCons, bool apenasXMLCancelado = false)
        {
            try
            {
                string strXML;
                string wsLinear;
                string strComando = "";
                string strTabela = "";
                string strArquivo = "";
                string strRetorno = "";

                bool xmlAutorizadoAdicionado = false;

                XmlDocument xmlDoc = new XmlDocument();

                // WSCons is enumerated through dynamic, so each element must be a WSRow or the
                // cast throws and the catch returns false.
                foreach (WSRow WSitem in (dynamic)WSCons)
                {

                    // The table comes from the record's date as month then two-digit year; month 7
                    // of a year ending in 25 gives "wslinear0725_arqs".
                    strTabela = "wslinear" + Convert.ToDateTime(WSitem.strDataRec).ToString("MMyy") + "_arqs";

                    strComando = "select xmlnfce, xmlnfce_canc, xmlnfce_inut from " + strTabela + " where ";
                    // A positive idregistro selects one row by id; otherwise the access key is
                    // matched, with single quotes doubled to fit inside the SQL literal and a null
                    // key treated as empty.
                    if (WSitem.idregistro > 0)
                        strComando += "id = " + WSitem.idregistro.ToString();
                    else
                        strComando += "chavenfe = '" + (WSitem.StrChaveNFe ?? "").Replace("'", "''") + "'";

                    DataTable DTRetorno = EvneNex.Model.BaseModel.ExecutaQueryDT(strComando);

                    // A key lookup may match several rows, and each one produces its own file
                    // entry.
                    foreach (DataRow DRCons in DTRetorno.Rows)
                    {
                        FileParameter Item = new FileParameter();
                        // The file suffix is the register number padded to three digits, so nCaixa
                        // 7 gives ".007". Inutilization files are named from the protocol, not the
                        // key.
                        switch (WSitem.nStatus)
                        {
                            case (int)EvneNex.Model.WSStatus.Autorizacao:
                                {
                                    wsLinear = "XMLNFCE";
                                    if (WSitem.modelo == (int)CodigoModelo.CFe)
                                        strArquivo = "CFe" + WSitem.StrChaveNFe + ".xml." + WSitem.nCaixa.ToString("000");
                                    else
                                        strArquivo = "NFe" + WSitem.StrChaveNFe + "-procNFe.xml." + WSitem.nCaixa.ToString("000");
                                    break;
                                }
                            case (int)EvneNex.Model.WSStatus.Cancelamento:
                                {
                                    wsLinear = "XMLNFCE_CANC";
                                    if (WSitem.modelo == (int)CodigoModelo.CFe)
                                        strArquivo = "CFe" + WSitem.StrChaveNFe + "-Canc.xml." + WSitem.nCaixa.ToString("000");
                                    else
                                        strArquivo = "NFe" + WSitem.StrChaveNFe + "-CancNFe.xml." + WSitem.nCaixa.ToString("000");
                                    break;
                                }
                            case (int)EvneNex.Model.WSStatus.Inutilizacao:
                                {
                                    wsLinear = "XMLNFCE_INUT";
                                    if (WSitem.modelo == (int)CodigoModelo.CFe)
                                        strArquivo = "CFe" + WSitem.StrProtocoloNFCe + "-Inut.xml." + WSitem.nCaixa.ToString("000");
                                    else
                                        strArquivo = "NFe" + WSitem.StrProtocoloNFCe + "-InutNFe.xml." + WSitem.nCaixa.ToString("000");
                                    break;
                                }
                            default:
                                {
                                    // An unknown status stops the whole call with false but keeps
                                    // items already added to objRetorno, unlike the validation
                                    // failures, which null it.
                                    return false;
                                }
                        }

                        // A DBNull column turns into an empty string and the row is skipped.
                        // DataRow column lookup ignores case, so the upper-case names match the
                        // lower-case columns in the query.
                        if (!string.IsNullOrEmpty(DRCons[wsLinear].ToString()))
                        {
                            strXML = Util.RetornaStringFromBase64(DRCons[wsLinear].ToString());

                            if (!string.IsNullOrEmpty(strXML))
                            {
                                if (WSitem.nStatus == (int)EvneNex.Model.WSStatus.Autorizacao)
                                {
                                    // The authorized XML must pass both the signature and the
                                    // protocol check. A failure drops every file gathered so far
                                    // for all items.
                                    xmlDoc.LoadXml(strXML);

                                    // The cancellation XML itself goes through neither check; for
                                    // inutilization only the protocol is checked.
                                    if ((!Util.VerificarAssinaturaXML(xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo))
                                    || (!Util.VerificarProtocoloXML(EvneNex.Model.WSStatus.Autorizacao, xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo)))
                                    {
                                        objRetorno = null;
                                        return false;
                                    }
                                }
                                else if (WSitem.nStatus == (int)EvneNex.Model.WSStatus.Inutilizacao)
                                {
                                    xmlDoc.LoadXml(strXML);
                                    if (!Util.VerificarProtocoloXML(EvneNex.Model.WSStatus.Inutilizacao, xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo))
                                    {
                                        objRetorno = null;
                                        return false;
                                    }
                                }

                                // When the protocol is empty, the NFe inutilization name uses the
                                // access key instead. The CFe name is built again the same way,
                                // with the empty protocol.
                                if (WSitem.nStatus == (int)EvneNex.Model.WSStatus.Inutilizacao && string.IsNullOrEmpty(WSitem.StrProtocoloNFCe))
                                {
                                    if (WSitem.modelo == (int)CodigoModelo.CFe)
                                        strArquivo = "CFe" + WSitem.StrProtocoloNFCe + "-Inut.xml." + WSitem.nCaixa.ToString("000");
                                    else
                                        strArquivo = "NFe" + WSitem.StrChaveNFe + "-InutNFe.xml." + WSitem.nCaixa.ToString("000");
                                }

                                // The list is created only when the first valid file appears. A
                                // list passed in by the caller is appended to.
                                if (objRetorno == null)
                                    objRetorno = new List<FileParameter>();

                                Item.ContentType = "application/text";
                                Item.File = strXML;
                                Item.FileName = strArquivo;

                                ((dynamic)objRetorno).Add(Item);

                                // For a cancelled note the authorized XML stored in the same row
                                // is attached too, unless only the cancellation file was
                                // requested.
                                if ((WSitem.nStatus == (int)EvneNex.Model.WSStatus.Cancelamento) && (!apenasXMLCancelado))
                                {
                                    strXML = Util.RetornaStringFromBase64(DRCons["XMLNFCE"].ToString());

                                    if (!string.IsNullOrEmpty(strXML))
                                    {
                                        xmlDoc.LoadXml(strXML);

                                        // A stored authorized XML that fails either check is not
                                        // an error here; the code then falls through to the
                                        // rebuild below.
                                        if ((Util.VerificarAssinaturaXML(xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo))
                                        && (Util.VerificarProtocoloXML(EvneNex.Model.WSStatus.Autorizacao, xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo)))
                                        {
                                            if (WSitem.modelo == (int)CodigoModelo.CFe)
                                                strArquivo = "CFe" + WSitem.StrChaveNFe + ".xml." + WSitem.nCaixa.ToString("000");
                                            else
                                                strArquivo = "NFe" + WSitem.StrChaveNFe + "-procNFe.xml." + WSitem.nCaixa.ToString("000");

                                            Item = new FileParameter();
                                            Item.ContentType = "application/text";
                                            Item.File = strXML;
                                            Item.FileName = strArquivo;

                                            ((dynamic)objRetorno).Add(Item);
                                            xmlAutorizadoAdicionado = true;
                                        }
                                    }

                                    // xmlAutorizadoAdicionado is declared once for the whole call, so after one
                                    // cancelled item gets a valid stored authorized XML, later
                                    // cancelled items skip the rebuild below.
                                    if (!xmlAutorizadoAdicionado)
                                    {
                                        // Only non-CFe notes are rebuilt. RecriarArquivoXML is
                                        // expected to leave the path of the written file in
                                        // strRetorno. For CFe nothing is written, so unless
                                        // strRetorno still holds an existing path from an earlier
                                        // item, the else branch ends the call with false.
                                        if (WSitem.modelo != (int)CodigoModelo.CFe)
                                            RecriarArquivoXML(WSitem, "." + WSitem.nCaixa.ToString("000"), EvneNex.Model.clsGeralBM.RetornaDiretorioBase(), ref strRetorno, false);

                                        if (File.Exists(strRetorno))
                                        {
                                            xmlDoc.Load(strRetorno);

                                            if ((!Util.VerificarAssinaturaXML(xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo))
                                            || (!Util.VerificarProtocoloXML(EvneNex.Model.WSStatus.Autorizacao, xmlDoc, (EvneNex.Model.CodigoModelo)WSitem.modelo)))
                                            {
                                                objRetorno = null;
                                                return false;
                                            }
                                            if (WSitem.modelo == (int)CodigoModelo.CFe)
                                                strArquivo = "CFe" + WSitem.StrChaveNFe + ".xml." + WSitem.nCaixa.ToString("000");
                                            else
                                                strArquivo = "NFe" + WSitem.StrChaveNFe + "-procNFe.xml." + WSitem.nCaixa.ToString("000");

                                            // The rebuilt file is loaded a second time only to
                                            // take its InnerXml as the file text.
                                            XmlDocument xmlTeste = new XmlDocument();
                                            xmlTeste.Load(strRetorno);
                                            Item = new FileParameter();
                                            Item.ContentType = "application/text";
                                            Item.File = xmlTeste.InnerXml;
                                            Item.FileName = strArquivo;

                                            ((dynamic)objRetorno).Insert(0, Item);
                                            // The rebuilt file is deleted once its text is held in
                                            // memory, so temporary files do not build up in the
                                            // base directory.
                                            if (File.Exists(strRetorno))
                                                File.Delete(strRetorno);
                                        }
                                        else
                                        {
                                            // No file after the rebuild attempt means the
                                            // authorized XML cannot be supplied, so the whole
                                            // result is discarded.
                                            objRetorno = null;
                                            return false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // An empty WSCons or a query with no rows also returns true, leaving objRetorno as
                // the caller passed it, possibly null.
                return true;
            }
            catch (Exception ex)
            {
                // Exceptions such as malformed XML in LoadXml, a bad record date or a failed query
                // give false and keep any partial list in objRetorno.
                return false;
            }
        }
        #endregion

        /// <summary>
        /// The default arguments give a manual record-processing run. The dispatcher fills retorno
        /// and retWS through ref, and its return value becomes this method's result.
        /// </summary>
        internal static bool WsProcessarManutencaoRegistros(EvneNex.Model.WSFiltros filtros, ref object retorno, ref object retWS, EvneNex.Model.tipoManutencaoRegistros tipoManutencaoRegistros = EvneNex.Model.tipoManutencaoRegistros.ProcessamentoRegistros, EvneNex.Model.TipoExecProcessamento tipoProcessamento = EvneNex.Model.TipoExecProcessamento.Manual)
        {
            try
            {
                Dictionary<string, object> dicParam = new Dictionary<string, object>();
                string strMetodo = "", parametro = "";
                // A maintenance type not matched below leaves both the method name and the channel
                // empty, and the request is still sent.
                if (tipoManutencaoRegistros == EvneNex.Model.tipoManutencaoRegistros.ProcessamentoRegistros)
                {
                    strMetodo = "XML_PROC_REGISTROS";
                    parametro = "WsNFCe";
                }
                else if (tipoManutencaoRegistros == EvneNex.Model.tipoManutencaoRegistros.RecriarXMLFaltante)
                {
                    strMetodo = "RECRIARARQUIVO_INSERIR";
                    parametro = "RecriarArquivo";
                }
                else if (tipoManutencaoRegistros == EvneNex.Model.tipoManutencaoRegistros.SalvarLogsPDV)
                {
                    strMetodo = "PDV_LOGS";
                    parametro = "PdvLogs";
                }

                dicParam.Add("XMLEnvio", "");
                dicParam.Add("Caixa", "000");
                dicParam.Add("Loja", filtros.loja);
                dicParam.Add("TipoArquivo", strMetodo);
                dicParam.Add("ValidaEmp", "1");
                // The dictionary holds objects, so the filter object and the processing type go to
                // the dispatcher as they are, not as strings.
                dicParam.Add("filtros", filtros);
                dicParam.Add("iTipoProc", (int)tipoProcessamento);

                return processarConsutlasSG(dicParam, ref retorno, ref retWS, parametro, "");
            }
            catch (Exception ex)
            {
                // Any exception while building or sending the request gives false, with retorno
                // and retWS left as the failed call left them.
                return false;
            }
        }
    }
}
