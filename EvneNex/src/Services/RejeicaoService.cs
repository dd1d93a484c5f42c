/*
 * Decides, from a numeric rejection status, whether a document submission can be retried, and if
 * so rewrites the access key string and the XML so they can be resent. ValidaRejeicao edits the
 * key by character position, recomputes its final check digit with mdlGeral.Calcula_DV, and then
 * copies the new key into the NFe Id attribute and the cDV element. All results go back through
 * ref parameters: the attempt counter, the key, the XML document and its serialized text. A
 * nonzero return with a bumped counter lets a calling loop resend, and the counter check stops all
 * work once three attempts are reached.
 */
using System;
using System.Threading;
using System.Xml;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Status;
using VelleTo;
using EvneNex.Model;

namespace EvneNex.Services
{
    public class RejeicaoService : BaseSefezService<retConsStatServ>
    {
        /// <summary>
        /// Returns 0 when no retry applies (an unlisted status, the attempt limit reached, or a
        /// failure before a branch sets the result), 1 for a retry, and 2 for the 526 branch; here
        /// 1 and 2 are otherwise handled alike.
        /// </summary>
        public int ValidaRejeicao(int icStat, ref int iQtdTentativas, ref string strChaveNFCe, ref object retEnvio, ref XmlDocument xmlDoc, ref string strXML)
        {
            var NFCe = new clsNFCe(this);
            var iRetorno = 0;
            var cc = string.Empty;
            try
            {
                // Checked before anything else, so a call with the counter already at 3 changes
                // nothing and returns 0.
                if (iQtdTentativas >= 3)
                    return iRetorno;

                Util.CriarLog("Iniciando validação de Rejeição do WS", "ValidaRejeicao", "RejeicaoService", false, false, false, false, TipoLog.WSlinear);

                if (icStat == 202 || icStat == 209)
                    iRetorno = 1;
                else if (icStat == 215 || icStat == 225 || icStat == 613)
                {
                    // Replaces only the character at index 34 with '9' and keeps the key length:
                    // the 34 characters before it and everything from index 35 on stay as they
                    // were.
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 34)}9{strChaveNFCe.Substring(35, strChaveNFCe.Length - 35)}";
                    // Any change within the first 43 characters requires recomputing the final
                    // check digit.
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 43 )}{mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43))}";
                    iRetorno = 1;
                }
                else if (icStat == 615)
                {
                    cc = DateTime.Now.ToString("yy");
                    // Overwrites characters 2–3 with the current two-digit year, e.g. "25" during
                    // 2025.
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 2)}{cc}{strChaveNFCe.Substring(4, strChaveNFCe.Length - 4)}";
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 43 )}{mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43))}";
                    iRetorno = 1;
                }
                else if (icStat == 616)
                {
                    cc = DateTime.Now.ToString("MM");
                    // Overwrites characters 4–5 with the current two-digit month, e.g. "03" in
                    // March.
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 4)}{cc}{strChaveNFCe.Substring(6, strChaveNFCe.Length - 6)}";
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 43 )}{mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43))}";
                    iRetorno = 1;
                }
                else if (icStat == 236 || icStat == 253 || icStat == 502)
                {
                    // No character is changed here; only the final check digit is recomputed from
                    // the first 43 characters.
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 43 )}{mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43))}";
                    iRetorno = 1;
                }
                else if (icStat == 704 || icStat == 703)
                {
                    // Only keys with '9' at index 34 get a retry; any other key leaves the result
                    // at 0.
                    if (strChaveNFCe.Substring(34, 1) == "9")
                    {
                        try
                        {
                            Util.CriarLog("Tratativa " + icStat + " dhRecbto = " + 
                                    ((dynamic)retEnvio).dhRecbto + " Horário Local: " + 
                                    NFCe.RetDataNowNFCe(), "ValidaRejeicao", "RejeicaoService", false, true);
                            DateTime dhRecbto = DateTime.Parse(((dynamic)retEnvio).dhRecbto.ToString());
                            Util.CriarLog("DataHora alterado. DataHora Local: " + NFCe.RetDataNowNFCe(), "ValidaRejeicao", "RejeicaoService", false, true, false, false, TipoLog.WSlinear);
                            // Writes the current local time from clsNFCe into a node reached by
                            // fixed child positions, so a change in element order would redirect
                            // or break this write; a failure is logged by the inner catch and
                            // gives no retry.
                            xmlDoc.GetElementsByTagName("NFe")[0].ChildNodes[0].ChildNodes[0].ChildNodes[6].InnerText = NFCe.RetDataNowNFCe();
                            iRetorno = 1;
                        }
                        catch (Exception ex)
                        {
                            Util.CriarLog($"Error: {ex}  - StackTrace: {ex.StackTrace}", "ValidaRejeicao", "RejeicaoService", false, false, false, false, TipoLog.WSlinear);
                        }
                    }
                }
                else if (icStat == 526)
                {
                    // Takes characters from the dhEmi text; for "2024-03-15T10:00:00" this gives
                    // "24" here and "03" below, aligning the key's year and month with the
                    // emission date.
                    cc = xmlDoc.GetElementsByTagName("dhEmi")[0].ChildNodes[0].InnerText.Substring(2,2);
                    strChaveNFCe = $"{strChaveNFCe.Substring(0,2)}{cc}{strChaveNFCe.Substring(4,strChaveNFCe.Length - 4)}";

                    cc = xmlDoc.GetElementsByTagName("dhEmi")[0].ChildNodes[0].InnerText.Substring(5,2);
                    strChaveNFCe = $"{strChaveNFCe.Substring(0,4)}{cc}{strChaveNFCe.Substring(6,strChaveNFCe.Length - 6)}";
                    strChaveNFCe = $"{strChaveNFCe.Substring(0, 43 )}{mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43))}";
                    iRetorno = 2;
                }
                else if (icStat == 878)
                {
                    // The emitter's state; after the first send NFe also holds infNFeSupl and Signature.
                    cc = xmlDoc.GetElementsByTagName("enderEmit")[0]["UF"].InnerText;
                    iRetorno = 1;
                }
            }
            catch (Exception ex)
            {
                // An exception thrown before iRetorno is set leaves it at 0, so no retry follows.
                Util.CriarLog($"Error: {ex}  - StackTrace: {ex.StackTrace}", "ValidaRejeicao", "RejeicaoService", false, false, false, false, TipoLog.WSlinear);
            }

            if (iRetorno == 1 || iRetorno == 2)
            {
                // The counter is incremented only when a retry is signalled.
                iQtdTentativas = iQtdTentativas + 1; 
                try
                {
                    // Both the Id attribute and cDV must match the new key; if either write fails,
                    // the error is logged and the XML is still serialized below.
                    xmlDoc.GetElementsByTagName("NFe")[0].Attributes["Id"].Value = "NFe" + strChaveNFCe;
                    xmlDoc.GetElementsByTagName("cDV")[0].ChildNodes[0].InnerText = mdlGeral.Calcula_DV(strChaveNFCe.Substring(0,43)).ToString();
                }
                catch (Exception ex)
                {
                    Util.CriarLog($"Error: {ex}  - StackTrace: {ex.StackTrace}", "ValidaRejeicao", "RejeicaoService", false, false, false, false, TipoLog.WSlinear);
                }
                strXML = xmlDoc.InnerXml;
                Util.CriarLog("icStat = " + icStat + " - Será feito nova tentativa de transmissão do XML", "ValidaRejeicao", "RejeicaoService", false, false, false, false, TipoLog.WSlinear);
                // Pauses 800 ms before returning, so the resend does not follow immediately.
                Thread.Sleep(800);
            }

            return iRetorno;
        }
    }
}
