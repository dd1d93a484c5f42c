/*
 * Marks NF-e documents as filed under a GED id by updating rows in monthly tables through
 * BaseModel.ExecutaQuery. Each public method parses one kind of XML: a contingency authorization,
 * an inutilization (as a range of numbers or as one manual record) or a cancellation event. It
 * takes a date from that XML to build the table name and runs a single UPDATE, or one UPDATE per
 * number. Parsing first tries the plain deserializer, and if that fails it wraps or patches the
 * root element before retrying. Errors go back to the caller.
 */
using System;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using LinearEstruturaXML.NFE.Utils;
using EvneNex.Model;
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;

namespace TaltaBex.Model.GED
{
    public class Processar_GED
    {
        public static bool Processar_AutorizacaoContingencia(string _nomeArquivo, string _strXML, double _gedID)
        {
            try
            {
                dynamic _XML;
                // A file whose name contains CONTOFF in any case, and that has no nfeProc root, is
                // taken as a bare NFe and wrapped so it can be read as nfeProc.
                if (_nomeArquivo.ToUpper().Contains("CONTOFF") && !(_strXML.Contains("<nfeProc>") || _strXML.Contains("<nfeProc ")))
                {
                    XmlDocument _xml = new XmlDocument();
                    _xml.LoadXml("<nfeProc>" + _strXML + "</nfeProc>");
                    // The wrapper root gets a version and namespace so the typed nfeProc
                    // deserializer can match it.
                    _xml.DocumentElement.SetAttribute("versao", "4.00");
                    _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    _XML = FunctionNFe.DeserializarNFe<nfeProc>(_xml.InnerXml);
                }
                else
                {
                    _XML = FunctionNFe.DeserializarNFe<nfeProc>(_strXML);
                }
                // The table is named from the month and two-digit year of emission, so a dhEmi of
                // 2024-03-15 gives "wslinear0324_arqs".
                string _tabela = "wslinear" + Convert.ToDateTime(_XML.NFe.infNFe.ide.dhEmi).ToString("MMyy") + "_arqs";
                string _chave = _XML.NFe.infNFe.Id;
                // Id may begin with an "NFe" prefix, matched in any case, which is removed to
                // leave the access key. Id needs at least three characters for Substring.
                if (_chave.Substring(0, 3).ToLower() == "nfe")
                {
                    _chave = _chave.Substring(3);
                }
                // Single quotes are doubled because the key is placed inside a SQL string literal.
                _chave = _chave.Replace("'", "''");
                string _query;
                // A positive GED id is stored with status 1. Zero or a negative id only sets
                // status 9 and leaves idGED unchanged.
                if (_gedID > 0)
                {
                    _query = "update " + _tabela + " set idGED = " + _gedID + ", StatusGED = 1 where chavenfe = '" + _chave + "'";
                }
                else
                {
                    _query = "update " + _tabela + " set StatusGED = 9 where chavenfe = '" + _chave + "'";
                }
                BaseModel.ExecutaQuery(_query);
                return true;
            }
            catch (Exception e)
            {
                // A bare throw passes the exception on with its original stack trace.
                throw;
            }
        }

        public static bool Processar_InutilizacaoPendentes(ref string _strXML, int _filial, double _gedID)
        {
            try
            {
                procInutNFe _XML = DeserializarXMLInut(_strXML);
                // The table is chosen from the receipt date of the inutilization response.
                string _tabela = "wslinear" + Convert.ToDateTime(_XML.retInutNFe.infInut.dhRecbto).ToString("MMyy") + "_arqs";
                // One UPDATE runs for each number in the inclusive range, so nNFIni 10 and nNFFin
                // 12 give updates for 10, 11 and 12. If the start is above the end, nothing is
                // updated.
                for (long _i = _XML.retInutNFe.infInut.nNFIni.Value; _i <= _XML.retInutNFe.infInut.nNFFin.Value; _i++)
                {
                    BaseModel.ExecutaQuery("update " + _tabela + " set statusGed = 1, idGED = " + _gedID + " where loja = " + _filial + " and num_nfce = " + _i + " and serie = " + Convert.ToInt32(_XML.retInutNFe.infInut.serie));
                }
                return true;
            }
            catch (Exception e)
            {
                throw;
            }

        }

        public static bool Processar_InutilizacaoManual(ref string _strXML, int _filial, double _gedID)
        {
            try
            {
                procInutNFe _XML = DeserializarXMLInut(_strXML);
                long _NumINI = _XML.retInutNFe.infInut.nNFIni.Value; 
                long _NumFIM = _XML.retInutNFe.infInut.nNFFin.Value;
                // Manual inutilizations update one row in a fixed table, matched on the exact
                // start and end of the range rather than on each number.
                BaseModel.ExecutaQuery("update wslinear_fxinut set statusGed = 1, idGED = " + _gedID + " where filial = " + _filial + " and NumINI = " + _NumINI + " and NumFIM = " + _NumFIM + " and serie = " + Convert.ToInt32(_XML.retInutNFe.infInut.serie));
                return true;
            }
            catch (Exception e)
            {
                throw;
            }
        }

        public static bool Processar_Cancelamento(string _strXML, double _gedID, XmlDocument _xmlDoc)
        {
            try
            {
                // Dynamic typing lets the code below read whichever parse succeeded.
                dynamic _XML = null;
                try
                {
                    _XML = FunctionNFe.DeserializarNFe<procEventoNFe>(_strXML);
                }
                catch
                {
                    // The second attempt adds version 2.00 and the namespace to the existing root.
                    try
                    {
                        XmlDocument _xml = new XmlDocument();
                        _xml.LoadXml(_strXML);
                        _xml.DocumentElement.SetAttribute("versao", "2.00");
                        _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                        _XML = FunctionNFe.DeserializarNFe<procEventoNFe>(_xml.InnerXml);
                    }
                    catch
                    {
                    }
                }
                // A parse with no evento is taken as a nested document. The second procEventoNFe
                // element (Item is zero-based) is unwrapped into a fresh root with version 4.00.
                if (_XML.evento == null)
                {
                    // The caller's XmlDocument is reused and its contents are overwritten.
                    _xmlDoc.LoadXml(_strXML);
                    _strXML = _xmlDoc.GetElementsByTagName("procEventoNFe").Item(1).InnerXml;
                    _strXML = "<procEventoNFe>" + _strXML + "</procEventoNFe>";
                    _xmlDoc.LoadXml(_strXML);
                    _xmlDoc.DocumentElement.SetAttribute("versao", "4.00");
                    _xmlDoc.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    _XML = FunctionNFe.DeserializarNFe<procEventoNFe>(_xmlDoc.InnerXml);
                }
                // The table comes from the event date, in the same MMyy form as for
                // authorizations.
                string _tabela = "wslinear" + Convert.ToDateTime(_XML.evento.infEvento.dhEvento).ToString("MMyy") + "_arqs";
                string _chave = _XML.evento.infEvento.chNFe;
                if (_chave.Substring(0, 3).ToLower() == "nfe")
                {
                    _chave = _chave.Substring(3);
                }
                _chave = _chave.Replace("'", "''");
                string _query = "update " + _tabela + " set idGED = " + _gedID + ", StatusGED = 1 where chavenfe = '" + _chave + "'";
                BaseModel.ExecutaQuery(_query);
                return true;
            }
            catch (Exception e)
            {
                throw;
            }
        }

        /// <summary>
        /// Deserialization is tried in up to three stages, each wrapping the input more than the
        /// one before it.
        /// </summary>
        private static procInutNFe DeserializarXMLInut(string strXml)
        {
            procInutNFe oProcInutNFe;
            try
            {
                try
                {
                    oProcInutNFe = FunctionNFe.DeserializarNFe<procInutNFe>(strXml);
                }
                catch
                {
                    // XML declarations are removed because one cannot appear inside the wrapper
                    // element.
                    strXml = strXml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                    strXml = strXml.Replace("<?xml version=\"1.0\"?>", "");
                    XmlDocument _xml = new XmlDocument();
                    // An empty InutNFe comes before the supplied content, so that content is read
                    // as the response part of procInutNFe.
                    _xml.LoadXml("<procInutNFe><InutNFe/>" + strXml + "</procInutNFe>");
                    _xml.DocumentElement.SetAttribute("versao", "4.00");
                    _xml.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    oProcInutNFe = FunctionNFe.DeserializarNFe<procInutNFe>(_xml.InnerXml);
                }
                // A parse that succeeds with no retInutNFe means the input was a bare response, so
                // it is wrapped and parsed again.
                if (oProcInutNFe.retInutNFe == null)
                {
                    strXml = strXml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                    strXml = "<procInutNFe><InutNFe/>" + strXml + "</procInutNFe>";
                    oProcInutNFe = FunctionNFe.DeserializarNFe<procInutNFe>(strXml);
                }
            }
            catch
            {
                // If any earlier stage fails, the input is wrapped without a version or namespace,
                // and only the utf-8 declaration is removed.
                strXml = strXml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                strXml = "<procInutNFe><InutNFe/>" + strXml + "</procInutNFe>";
                oProcInutNFe = FunctionNFe.DeserializarNFe<procInutNFe>(strXml);
            }

            return oProcInutNFe;

        }
    }
}
