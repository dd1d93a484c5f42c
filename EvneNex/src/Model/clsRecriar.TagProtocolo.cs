/*
 * Rebuilds the SEFAZ protocol XML fragments of NFC-e records from the monthly wslinear _arqs
 * tables, and holds helpers for an ICMS rate lookup, a CFe log query and a CFOP choice.
 * RecriarTagProtocoloXML builds the table name from the WSRow received date and takes the first
 * row that matches. It looks up the company when none is passed, then hands off by WSStatus to one
 * of three builders. The builders fill protNFe, retEnvEvento or retInutNFe objects with fixed
 * status codes and stored protocol data, serialize them, and return the text through the ref
 * string. Any failure is logged and turned into false, so the ref string is only set on success.
 */
using EvneNex.DB;
using GalnoNor;
using MideZo.Models;
using VelleTo;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using EvneNex.Services;
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;
using Microsoft.Win32;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        private string nNomIntegracao = "";
        private string intPagCnpj = "";
        private string intPagUsuario = "";
        private Random random = new Random();
        private const decimal vlrLimite = 0.02m;

        public clsRecriar()
        {
        }

        #region RetornarAliquotaReducao

        /// <summary>
        /// Joins es1 to icms on the item's entry ICMS code for one item and one company, and
        /// returns the rate and the base reduction through the ref arguments. If several rows
        /// match, the last row's values remain. With no match both are set to 0. It returns true
        /// whenever the query itself succeeds.
        /// </summary>
        private bool RetornarAliquotaReducao(double iEs1_cod, int nEmpLogin, ref decimal cAliqInt, ref decimal cRedBase)
        {
            try
            {
                string sSQL = "select icms.valor,es1_redicm From es1 inner join icms on es1.es1_icmsent = icms.codigo";
                sSQL += " where es1_cod = " + iEs1_cod.ToString();
                sSQL += " and es1_empresa = " + nEmpLogin;
                DataTable rs = BaseModel.ExecutaQueryDT(sSQL);

                if (rs.Rows.Count != 0)
                {

                    foreach (DataRow item in rs.Rows)
                    {
                        // DataRow lookup by column name falls back to a case-insensitive match, so
                        // "Valor" finds the selected valor column.
                        cAliqInt = Convert.ToDecimal(item["Valor"]);
                        cRedBase = Convert.ToDecimal(item["es1_redicm"]);
                    }
                }
                else
                {
                    cAliqInt = 0;
                    cRedBase = 0;
                }
                rs.Dispose();
                return true;
            }
            catch (Exception)
            {

                throw;
            }
        }

        #endregion

        #region Filtros_LogCFe

        /// <summary>
        /// Builds a select on a monthly CFe log table plus a WHERE text made of optional filters,
        /// returned through the out parameters. Each filter is added only when its input string is
        /// non-empty.
        /// </summary>
        private bool Filtros_LogCFe(string sLoja, string sCaixa, string sSerie, string sNF, string sRV, string sDataInicio, string sDataFinal, long ID, out string csql, out string sCriterio)
        {
            try
            {
                sCriterio = "";
                int iValor = 0;

                if (!string.IsNullOrEmpty(sCaixa))
                { sCriterio += " AND caixa = '" + sCaixa.PadLeft(3, Convert.ToChar("0")).Replace("'", "''") + "'"; }

                // The check below tests the text, not the parse, so a non-numeric series such as
                // "A" still adds the filter serie = '0'.
                Int32.TryParse(sSerie, out iValor);
                if (!string.IsNullOrEmpty(sSerie))
                { sCriterio += " AND serie = '" + iValor.ToString() + "'"; }

                if (!string.IsNullOrEmpty(sNF))
                {
                    long nNF = 0;
                    // A non-numeric number also parses to 0 and filters num_cfe = 0.
                    Int64.TryParse(sNF, out nNF);
                    sCriterio += " AND num_cfe = " + nNF.ToString();
                }

                if (!string.IsNullOrEmpty(sRV))
                { sCriterio += " AND rv = '" + sRV.PadLeft(6, Convert.ToChar("0")).Replace("'", "''") + "'"; }

                // With both dates the filter is a BETWEEN range. With only a start date it is an
                // exact match on that day. An end date without a start date adds no filter.
                if ((!string.IsNullOrEmpty(sDataInicio)) && (!string.IsNullOrEmpty(sDataFinal)))
                {
                    sCriterio += " AND dt_doc between '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd") + "' and '" + Convert.ToDateTime(sDataFinal).ToString("yyyy-MM-dd") + "'";
                }
                else if (!string.IsNullOrEmpty(sDataInicio))
                { sCriterio += " AND dt_doc = '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd") + "'"; }

                // The "where 1=1" prefix lets every clause above start with AND, and it is added
                // only when at least one clause exists.
                if (!string.IsNullOrEmpty(sCriterio))
                    sCriterio = "where 1=1" + sCriterio;

                // The table name joins log, the store padded to three digits, cfe, and the start
                // date's yy then MM: store "5" with yy 24 and MM 03 gives log005cfe2403. An empty
                // start date makes Convert.ToDateTime throw here, and the exception is rethrown.
                csql = "select * from log" + sLoja.PadLeft(3, Convert.ToChar("0")) + "cfe" + Convert.ToDateTime(sDataInicio).ToString("yy") + Convert.ToDateTime(sDataInicio).ToString("MM") + " " + sCriterio;


                return true;
            }
            catch (Exception)
            {

                throw;
            }

        }

        #endregion

        #region RecriarTagProtocolo Arquivos XML

        /// <summary>
        /// Cria Tag dentro dos arquivos XML SEFAZ
        /// </summary>
        /// <param name="_status"></param>
        /// <param name="_wsrow"></param>
        /// <param name="_empresa"></param>
        /// <returns></returns>
        public static Boolean RecriarTagProtocoloXML(WSStatus _status, WSRow _wsrow, ref string _tagProtocolo, Empresa _empresa = null)
        {
            try
            {
                // The WHERE text comes from Util.RetornarCriterioWSArqs; when it is empty there is
                // nothing to look up, so the method returns false.
                string _criterio = Util.RetornarCriterioWSArqs(_wsrow);
                if (string.IsNullOrEmpty(_criterio))
                    return false;

                string comando = "select data, hora, serie, num_nfce, status_arq, chaveNFe, wsdhRecbto, WsNProt_trans, WsNprot_canc from ";
                // This table name puts MM before yy, the reverse of the log tables: month 03 of
                // year 24 gives wslinear0324_arqs.
                comando += "wslinear" + Convert.ToDateTime(_wsrow.strDataRec).ToString("MM") + Convert.ToDateTime(_wsrow.strDataRec).ToString("yy") + "_arqs ";
                comando += _criterio;

                DataTable dt = BaseModel.ExecutaQueryDT(comando);

                if (dt == null || dt.Rows.Count <= 0)
                    return false;

                // Only the first matching row is used, even when the criteria match more than one.
                DataRow _rs = dt.Rows[0];

                if (_rs == null)
                    return false;

                // When no company is passed, it is looked up by the WSRow store code; the builders
                // read its code, UF and CNPJ.
                if (_empresa == null)
                    _empresa = Empresa.LocalizarPorCodigo(_wsrow.nLojaNFCe, false);

                switch (_status)
                {
                    case WSStatus.Autorizacao:

                        return RecriarTagProtocoloXML_Autorizacao(ref _tagProtocolo, _wsrow, _empresa, _rs);

                    case WSStatus.Cancelamento:

                        return RecriarTagProtocoloXML_Cancelamento(ref _tagProtocolo, _wsrow, _empresa, _rs);

                    case WSStatus.Inutilizacao:

                        return RecriarTagProtocoloXML_Inutilizacao(ref _tagProtocolo, _wsrow, _empresa, _rs);

                    // Statuses other than the three handled fall through to false without building
                    // anything.
                    default:
                        break;
                }
                return false;
            }
            catch (Exception ex)
            {
                // Every exception is caught, logged with its message and stack trace, and reported
                // as false, so callers never get an exception from this method.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "RecriarTagAutorizacaoXML", false, false, false, false, TipoLog.WSlinear);
                return false;
            }

        }

        /// <summary>
        /// Monta TAG de Autorização
        /// </summary>
        /// <param name="_xml"></param>
        /// <param name="_wsrow"></param>
        /// <param name="_empresa"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        private static Boolean RecriarTagProtocoloXML_Autorizacao(ref string _xml, WSRow _wsrow, Empresa _empresa, DataRow rs)
        {
            try
            {
                clsNFCe _NFe = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, int.Parse(_empresa.Emp_Codigo))), (int)CodigoModelo.NFCe));

                LinearEstruturaXML.NFE.BaseNF.Protocolo.protNFe protocolo = new LinearEstruturaXML.NFE.BaseNF.Protocolo.protNFe();
                string xml = "";

                // Without a stored authorization protocol number there is nothing to rebuild, so
                // the ref string is left as it was.
                if (string.IsNullOrEmpty(rs["WsNprot_trans"].ToString()))
                    return false;

                // An empty layout becomes "4.00" and is written back onto the caller's WSRow, so
                // the change outlives this call.
                if (string.IsNullOrEmpty(_wsrow.LayoutNFCe))
                    _wsrow.LayoutNFCe = "4.00";
                protocolo.versao = _wsrow.LayoutNFCe;

                protocolo.infProt = new LinearEstruturaXML.NFE.BaseNF.Protocolo.infProt();
                protocolo.infProt.verAplic = "W-1.4.45";
                protocolo.infProt.chNFe = rs["chaveNFe"].ToString();
                // The status is fixed at 100 with the matching fixed reason text, whatever the row
                // holds beyond the key and protocol.
                protocolo.infProt.cStat = 100;
                // The stored receipt time is used only when it parses as a date; otherwise the
                // current time is used. The format gives seconds plus the UTC offset, such as
                // -03:00.
                if (!string.IsNullOrEmpty(rs["WsdhRecbto"].ToString()) && Util.IsDate(rs["WsdhRecbto"].ToString()))
                {
                    protocolo.infProt.dhRecbto = Convert.ToDateTime(rs["WsdhRecbto"]).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                else
                {
                    protocolo.infProt.dhRecbto = Convert.ToDateTime(DateTime.Now).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                protocolo.infProt.nProt = rs["WsNprot_trans"].ToString();
                protocolo.infProt.xMotivo = "Autorizado o uso da NF-e";

                // Only the inner XML of the serialized protNFe is kept, and its XML declaration is
                // removed so the text can be embedded in another document.
                xml = LinearEstruturaXML.NFE.Utils.FunctionNFe.Serializar(protocolo).InnerXml;

                xml = Util.RemoveXMLDeclaration(xml);

                if (!String.IsNullOrEmpty(xml))
                {
                    _xml = xml;
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "RecriarTagProtocoloXML_Autorizacao", false, true, false, false, TipoLog.WSlinear);
                return false;
            }

        }

        /// <summary>
        /// Monta TAG de Cancelamento
        /// </summary>
        /// <param name="_xml"></param>
        /// <param name="_wsrow"></param>
        /// <param name="_empresa"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        private static Boolean RecriarTagProtocoloXML_Cancelamento(ref string _xml, WSRow _wsrow, Empresa _empresa, DataRow rs)
        {
            try
            {
                // Unlike the other two builders, this service is created with a fixed 1 rather
                // than the PDV_NFCE_TIPO_AMBIENTE parameter, and tpAmb is set to "1" below in both
                // objects as well.
                clsNFCe _NFCe = new clsNFCe(new SefazService(1, (int)CodigoModelo.NFCe));

                LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento retEnvEvento = new LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento();
                LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEvento retEventoNFe = new LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEvento();

                string xml = "", xmlStatus = "", xmlTag = "";

                // The cancellation protocol number is required, and it becomes the nProt of the
                // inner event.
                if (string.IsNullOrEmpty(rs["WsNprot_canc"].ToString()))
                    return false;

                if (string.IsNullOrEmpty(_wsrow.LayoutNFCe))
                    _wsrow.LayoutNFCe = "4.00";


                retEnvEvento.versao = _wsrow.LayoutNFCe;
                retEnvEvento.tpAmb = "1";
                retEnvEvento.cOrgao = _empresa.UF_IBGE.ToString();
                retEnvEvento.verAplic = "W-1.4.48";
                // The batch result carries fixed status 128, batch id 1 and the company's UF IBGE
                // code as the issuing body.
                retEnvEvento.cStat = 128;
                retEnvEvento.xMotivo = "Lote de Evento Processado";
                retEnvEvento.idLote = 1;

                retEventoNFe.versao = _wsrow.LayoutNFCe;
                retEventoNFe.infEvento = new LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoRet();
                retEventoNFe.infEvento.cOrgao = _empresa.UF_IBGE.ToString();
                retEventoNFe.infEvento.verAplic = "W-1.4.48";
                retEventoNFe.infEvento.tpAmb = "1";
                retEventoNFe.infEvento.chNFe = rs["chaveNFe"].ToString();
                // A WSRow file type of 3 selects event type 110112; every other type gets 110111.
                if (_wsrow.iTipoArq == 3)
                {
                    retEventoNFe.infEvento.tpEvento = "110112";
                }
                else
                {
                    retEventoNFe.infEvento.tpEvento = "110111";
                }
                retEventoNFe.infEvento.cStat = 135;
                if (!string.IsNullOrEmpty(rs["WsdhRecbto"].ToString()) && Util.IsDate(rs["WsdhRecbto"].ToString()))
                {
                    retEventoNFe.infEvento.dhRegEvento = Convert.ToDateTime(rs["WsdhRecbto"]).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                else
                {
                    // Without a valid stored receipt time, the event time is built from the row's
                    // data and hora columns plus the UTC offset of the machine's current time,
                    // such as 2024-01-02T10:20:30-03:00.
                    retEventoNFe.infEvento.dhRegEvento = Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "T" +
                                                        Convert.ToDateTime(rs["hora"]).ToString("HH:mm:ss") + Convert.ToDateTime(DateTime.Now).ToString("zzz");
                }
                retEventoNFe.infEvento.nProt = rs["WsNprot_canc"].ToString();
                retEventoNFe.infEvento.xMotivo = "Evento registrado e vinculado a NF-e";
                retEventoNFe.infEvento.nSeqEvento = "1";

                // The batch holds a single event, so nSeqEvento is always "1".
                List<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEvento> evento = new List<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEvento>();


                evento.Add(retEventoNFe);
                retEnvEvento.retEvento = evento;

                xml = LinearEstruturaXML.NFE.Utils.FunctionNFe.Serializar(retEnvEvento).InnerXml;

                _NFCe.AssinarValidar(xml, ref xmlStatus, ref xmlTag, _empresa, true, false);

                xml = Util.RemoveXMLDeclaration(xml);

                XmlDocument xmlDoc = new XmlDocument();
                // The serialized batch is placed after an empty evento element inside a
                // procEventoNFe root. The root then gets the layout as versao and the portal
                // namespace as xmlns.
                xmlDoc.LoadXml("<procEventoNFe><evento/>" + xml + "</procEventoNFe>");
                xmlDoc.DocumentElement.SetAttribute("versao", _wsrow.LayoutNFCe);
                xmlDoc.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                xml = xmlDoc.InnerXml;

                if (!String.IsNullOrEmpty(xml))
                {
                    _xml = xml;
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "RecriarTagProtocoloXML_Cancelamento", false, true, false, false, TipoLog.WSlinear);
                return false;
            }

        }

        /// <summary>
        /// Monta XML de Inutilização
        /// </summary>
        /// <param name="_xml"></param>
        /// <param name="_wsrow"></param>
        /// <param name="_empresa"></param>
        /// <param name="rs"></param>
        /// <returns></returns>
        private static Boolean RecriarTagProtocoloXML_Inutilizacao(ref string _xml, WSRow _wsrow, Empresa _empresa, DataRow rs)
        {
            try
            {
                clsNFCe _NFe = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, int.Parse(_empresa.Emp_Codigo))), (int)CodigoModelo.NFCe));

                string xml = "", xmlStatus = "", xmlTag = "";

                // The lookup is case-insensitive, so this reads the same WsNProt_trans column that
                // the other builders use.
                if (string.IsNullOrEmpty(rs["wsNProt_trans"].ToString()))
                    return false;

                if (string.IsNullOrEmpty(_wsrow.LayoutNFCe))
                    _wsrow.LayoutNFCe = "4.00";

                if (!string.IsNullOrEmpty(rs["WsdhRecbto"].ToString()) && Util.IsDate(rs["WsdhRecbto"].ToString()))
                {
                    Convert.ToDateTime(rs["WsdhRecbto"]).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                else
                {
                    string.Concat(Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd"), "T",
                                  Convert.ToDateTime(rs["hora"]).ToString("HH:mm:ss"), Convert.ToDateTime(DateTime.Now).ToString("zzz"));
                }

                LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe retInut = new LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe();
                retInut.infInut = new LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.infInutRet();
                // Id joins "ID", the UF, the record date as yy, the CNPJ, the mod value 65, the
                // three-digit series and the number twice as nine-digit start and end. For
                // example, series 1 and number 123 end the Id in 001000000123000000123. Nine-digit
                // numbers fit Int32, whose limit is 2147483647.
                string Id = "ID";
                Id += _empresa.UF_IBGE.ToString();
                Id += Convert.ToDateTime(rs["data"]).ToString("yy");

                Id += _empresa.CNPJ;
                Id += "65";
                // The series in the Id comes from the WSRow, while the serie element below reads
                // the row's serie column.
                Id += string.Format("{0:000}", _wsrow.iSerieNFCe);
                Id += string.Format("{0:000000000}", Convert.ToInt32(rs["num_nfce"]));
                Id += string.Format("{0:000000000}", Convert.ToInt32(rs["num_nfce"]));


                retInut.infInut.Id = Id;
                retInut.infInut.tpAmb = "1";
                retInut.infInut.verAplic = "W-1.4.38";
                retInut.infInut.cStat = 102;
                retInut.infInut.xMotivo = "Inutilização de número homologado";
                retInut.infInut.cUF = _empresa.UF_IBGE.ToString();
                // The year is the two-digit yy of the row date turned into a number, so yy "05"
                // becomes 5.
                retInut.infInut.ano = Convert.ToInt32(Convert.ToDateTime(rs["data"]).ToString("yy"));
                retInut.infInut.CNPJ = _empresa.CNPJ;
                retInut.infInut.mod = "65";
                retInut.infInut.serie = Convert.ToInt32(rs["serie"]);
                // Start and end are the same number, so each rebuilt record covers exactly one
                // number.
                retInut.infInut.nNFIni = Convert.ToInt32(rs["num_nfce"]);
                retInut.infInut.nNFFin = Convert.ToInt32(rs["num_nfce"]);
                if (!string.IsNullOrEmpty(rs["WsdhRecbto"].ToString()) && Util.IsDate(rs["WsdhRecbto"].ToString()))
                {
                    retInut.infInut.dhRecbto = Convert.ToDateTime(rs["WsdhRecbto"]).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                else
                {
                    // The fallback time comes from the NFC-e helper's RetDataNowNFCe, not from the
                    // data and hora columns.
                    retInut.infInut.dhRecbto = Convert.ToDateTime(_NFe.RetDataNowNFCe()).ToString("yyyy-MM-ddTHH:mm:sszzz");
                }
                retInut.infInut.nProt = rs["wsNProt_trans"].ToString();

                xml = LinearEstruturaXML.NFE.Utils.FunctionNFe.Serializar(retInut).InnerXml;
                _NFe.AssinarValidar(xml, ref xmlStatus, ref xmlTag, _empresa, true, false);
                // Whatever AssinarValidar left in xmlTag is put in front of the declaration-free
                // serialized text.
                xml = xmlTag + Util.RemoveXMLDeclaration(xml);

                XmlDocument xmlDoc = new XmlDocument();
                // The text follows an empty InutNFe element inside a procInutNFe root, which gets
                // versao and the portal namespace the same way as the cancellation wrapper.
                xmlDoc.LoadXml("<procInutNFe><InutNFe/>" + xml + "</procInutNFe>");
                xmlDoc.DocumentElement.SetAttribute("versao", _wsrow.LayoutNFCe);
                xmlDoc.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                xml = xmlDoc.InnerXml;

                // Both common forms of the XML declaration are removed from the final text.
                xml = xml.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                xml = xml.Replace("<?xml version=\"1.0\"?>", "");

                if (!String.IsNullOrEmpty(xml))
                {
                    _xml = xml;
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "RecriarTagProtocoloXML_Inutilizacao", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        #endregion

        #region BackCFOP

        /// <summary>
        /// Picks the CFOP from the configured values or fixed fallbacks, testing in this order:
        /// fuel, taxed trade, taxed industry, then tax substitution for trade and for industry.
        /// Fuel applies only when combustivel is 1 and anpCodigo is non-empty. The "F" tax code is
        /// compared without regard to case. Any case not matched, such as producao 1 with
        /// tributacao "f" and an empty SubstitutoTributarioIndustria, or a producao other than 0 or
        /// 1, ends at 5405.
        /// </summary>
        private static string BackCFOP(CFOPRecriarXML cfop,int producao, string tributacao,int combustivel, string anpCodigo)
        {
            try
            {
                /* Combustivel */
                if(combustivel == 1 && !cfop.Combustivel.Equals("") && !String.IsNullOrEmpty(anpCodigo))
                {
                    return cfop.Combustivel;
                }
                else if(combustivel == 1 && cfop.Combustivel.Equals("") && !String.IsNullOrEmpty(anpCodigo))
                {
                    return "5656";
                }
                /* Comercio */
                else if(producao == 0 && !tributacao.ToUpper().Equals("F") && !cfop.Tributado.Equals(""))
                {
                    return cfop.Tributado;
                }
                else if (producao == 0 && !tributacao.ToUpper().Equals("F") && cfop.Tributado.Equals(""))
                {
                    // Trade with a non-"F" tax code and no configured value falls back to 5102,
                    // just as industry falls back to 5101 and fuel to 5656.
                    return "5102";
                }
                /* Industria*/
                else if(producao == 1 && !tributacao.ToUpper().Equals("F") && !cfop.TributadoIndustria.Equals(""))
                {
                    return cfop.TributadoIndustria;
                }
                else if(producao == 1 && !tributacao.ToUpper().Equals("F") && cfop.TributadoIndustria.Equals(""))
                {
                    return "5101";
                }
                /* Substituto Tributario Comercio */
                else if (producao == 0 && tributacao.ToUpper().Equals("F") && !cfop.SubstitutoTributario.Equals(""))
                {
                    return cfop.SubstitutoTributario;
                }
                /* Substituto Tributario Industria*/
                else if (producao == 1 && tributacao.ToUpper().Equals("F") && !cfop.SubstitutoTributarioIndustria.Equals(""))
                {
                    return cfop.SubstitutoTributarioIndustria;
                }
                return "5405";

            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
