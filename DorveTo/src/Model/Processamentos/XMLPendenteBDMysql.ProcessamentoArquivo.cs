/*
 * Takes one fiscal XML file for a store through its processing. The file is loaded and its kind is
 * found from its name, or from a contingency status in its content. It is then deserialized and
 * handed to a handler for that kind, inside a database connection. When the handler succeeds, two
 * flags decide whether SEFAZ is consulted and whether the file is sent to GED. Failures come back
 * as a false result plus a message in the ref string; they are not thrown to the caller.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using Microsoft.Win32;
using CydeRo.Entities;
using System.Linq;
using System.Runtime.InteropServices;
using DorveTo.Controllers;
using DorveTo.Model.Integracoes;
using VelleTo;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Util;


namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
        /// <summary>
        /// Returns true only when the file exists, deserializes, has a handled type, its handler
        /// succeeds, and the later SEFAZ and GED steps do not throw.
        /// </summary>
        public static bool Processar(FileInfo _arquivo, int _loja, ref string _erros, string xmlArquivo = "", object objXmlArquivo = null)
        {
            try
            {
                // Both flags start true, and only the switch cases below clear them.
                bool enviarGED = true;
                bool consultarSEFAZ = true;
                string relatorio = "";
                XmlDocument xmlDoc = new XmlDocument();
                dynamic xmlItems;
                // Cleared at the start, so the caller never sees a message left from an earlier
                // call.
                _erros = "";
                PainelNFCe painelNFCe = new PainelNFCe();

                xmlItems = null;

                EvneNex.Util.CriarLog($"XMLPendenteBD - Processando arquivo: {_arquivo.FullName}", "XMLPendenteBDMysql", "Processar", false, false, false, false, EvneNex.Model.TipoLog.DEBUG);
                if (File.Exists(_arquivo.FullName))
                {
                    xmlDoc.Load(_arquivo.FullName);
                    relatorio = xmlDoc.InnerXml;
                    TipoArquivo tipoXML = EvneNex.Util.RetornarTipoArquivo(_arquivo.Name);

                    #region ATO COTEPE
                    // A `<cStat>CONT</cStat>` in the content overrides the name-based type. The
                    // document is rebuilt from the first NFe element's inner XML under a new NFe
                    // root. If there is no NFe element, Item(0) gives null and the outer catch
                    // returns false.
                    if (relatorio.Contains("<cStat>CONT</cStat>"))
                    {
                        tipoXML = TipoArquivo.Contingencia;
                        relatorio = $"<NFe>{xmlDoc.GetElementsByTagName("NFe").Item(0).InnerXml}</NFe>";
                        xmlDoc.LoadXml(relatorio);

                    }
                    #endregion

                    // The content and document go by ref, so handlers and GED get whatever
                    // SerializarXML leaves in them.
                    xmlItems = EvneNex.Util.SerializarXML(tipoXML, ref relatorio, ref xmlDoc);

                    // An XML that cannot be deserialized returns false with _erros still empty.
                    if (xmlItems == null)
                        return false;

                    using (var conn = DBHelper.ConexaoBD(BancoConexao.Definido))
                    {
                        // The emission date string dhEmi is parsed here, before the inner try, so
                        // a bad date is caught by the outer catch.
                        CydeRoArqs arqLog = new CydeRoArqs(Convert.ToDateTime(xmlItems.NFe.infNFe.ide.dhEmi), conn);
                        try
                        {

                            arqLog.Loja = _loja;

                            // Authorization, contingency and homologated cancellation keep both
                            // follow-ups. Pending and denied skip GED, pending cancellation skips
                            // both, and inutilization skips SEFAZ.
                            switch (tipoXML)
                            {
                                case TipoArquivo.Autorizacao:
                                    if (!Processar_Autorizacao(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    break;
                                case TipoArquivo.Contingencia:
                                    if (!Processar_Contingencia(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    break;
                                case TipoArquivo.Pendente:
                                    if (!Processar_Pendente(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    enviarGED = false;
                                    break;
                                case TipoArquivo.CancelamentoPendente:
                                    if (!Processar_CancelamentoPendente(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    enviarGED = false;
                                    consultarSEFAZ = false;
                                    break;
                                case TipoArquivo.Denegado:
                                    if (!Processar_Denegado(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    enviarGED = false;
                                    break;
                                case TipoArquivo.CancelamentoHomologado:
                                    if (!Processar_Cancelamento(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    break;
                                case TipoArquivo.Inutilizacao:
                                    if (!Processar_Inutilizacao(relatorio, xmlDoc, xmlItems, _arquivo, ref arqLog, ref _erros))
                                        return false;
                                    consultarSEFAZ = false;
                                    break;
                                // An unrecognized type only logs and returns false without setting
                                // _erros.
                                default:
                                    EvneNex.Util.CriarLog("Tipo de arquivo inválido! não será processado", "XMLPendenteBDMysql", "Processar", false, false, false, false, EvneNex.Model.TipoLog.DEBUG);
                                    return false;
                            }

                            // Runs only after the handler succeeded, and always before GED. It
                            // gets arqLog as the handler may have replaced it through ref.
                            if (consultarSEFAZ){
                                ConsultarSEFAZ(arqLog, painelNFCe);
                            }

                            if (enviarGED){
                                EnviarGED(_arquivo, _loja, relatorio);
                            }
                            
                            return true;
                        }
                        catch (Exception ex)
                        {
                            _erros = ex.Message;
                            EvneNex.Util.CriarLog($"Erro:{ex.Message} / {ex.StackTrace}", "XMLPendenteBDMysql", "Processar", false, true, false, false, EvneNex.Model.TipoLog.DEBUG);
                            // arqLog could have been replaced with null by a handler through ref.
                            // Otherwise its table name is passed on so the error can be checked
                            // for corruption.
                            if (arqLog != null)
                            {
                                EvneNex.Util.VerificaErroCorrompimento(ex.Message, ex.HResult, arqLog.NomeTabela, "");
                            }
                            return false;
                        }
                    }
                }
                else
                {
                    // A missing file is only logged, then falls through to false with _erros
                    // empty.
                    EvneNex.Util.CriarLog($"Arquivo não existe no diretório {_arquivo.FullName}", "XMLPendenteBDMysql", "Processar", false, false, false, false, EvneNex.Model.TipoLog.DEBUG);
                }

                return false;
            }
            catch (Exception ex)
            {
                // Catches failures outside the connection block: loading or parsing the XML, the
                // contingency rebuild, serialization, opening the connection and parsing the date.
                _erros = ex.Message;
                EvneNex.Util.CriarLog($"Erro:{ex.Message} / {ex.StackTrace}", "XMLPendenteBDMysql", "Processar", false, true, false, false, EvneNex.Model.TipoLog.DEBUG);
                return false;
            }
        }
    }       
}
