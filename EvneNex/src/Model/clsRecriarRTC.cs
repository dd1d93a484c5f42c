/*
 * Adds IBS/CBS tax groups to an NF-e/NFC-e XML string before authorization. AplicarRTC_Autorizacao
 * checks the parameters and the company regime, then walks every det item. For each item whose
 * product registration passes ValidarCadastroItensRTC and that has no IBSCBS yet, it computes the
 * base and vItem from the prod values and the item's vICMS, and loads CST, class code and rates
 * through BuscaDadosBanco. It then writes imposto/IBSCBS and det/vItem. AddIBSCBS_Item and the
 * loop add each item's amounts into one IbscbsTotalsAcc per call, which AddIBSCBS_Tot and
 * Add_vNFTot finally turn into total/IBSCBSTot and total/vNFTot.
 */
using System;
using System.Data;
using System.Xml;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Diagnostics;
using System.Collections.Generic;
using System.Net.Sockets;
using EvneNex.Model;
using System.Xml.Serialization;
using System.Globalization;
using EvneNex.DB;
using System.Linq;

namespace EvneNex.Model
{
    /// <summary>
    /// Holds no static state; each call to AplicarRTC_Autorizacao creates its own accumulator, so
    /// concurrent or repeated calls never share totals.
    /// </summary>
    public static class clsRecriarRTC
    {
        /// <summary>
        /// Per-item tax setup filled by BuscaDadosBanco and read by AddIBSCBS_Item. Percentages are
        /// in percent units, so 12.5 means 12.5%, because every use divides by 100.
        /// </summary>
        sealed class IbscbsRates
        {
            /// <summary>
            /// When true, AddIBSCBS_Item writes a gRed group with the reduction and effective rate
            /// under each of gIBSUF, gIBSMun and gCBS.
            /// </summary>
            public bool Hab_gRed;
            /// <summary>
            /// When true, the city rates are loaded and the gIBSCBS group with base and amounts is
            /// written; when false all three rates stay 0 and only CST and cClassTrib are emitted.
            /// </summary>
            public bool Hab_gIbsCbs;
            /// <summary>
            /// Read by AplicarRTC_Autorizacao: when every processed item has it set,
            /// total/IBSCBSTot is not written.
            /// </summary>
            public bool Hab_Mono;
            public decimal pIBSUF;
            public decimal pIBSMun;
            public decimal pCBS;
            /// <summary>
            /// Reduction percentage from column predibs; it is applied to both the state and the
            /// municipal IBS rate.
            /// </summary>
            public decimal pRedAliqUF;
            /// <summary>
            /// Reduction percentage from column predcbs, applied to the CBS rate only.
            /// </summary>
            public decimal pRedAliqCBS;
            /// <summary>
            /// These defaults are always overwritten by BuscaDadosBanco with the database values
            /// left-padded to 3 and 6 digits.
            /// </summary>
            public string CST = "000";
            public string ClassTrib = "000000";
        }

        /// <summary>
        /// Running document totals. Each addition is rounded to two places, so each total equals
        /// the sum of already-rounded item values rather than a rounding of the exact sum.
        /// </summary>
        sealed class IbscbsTotalsAcc
        {
            /// <summary>
            /// Grows only for items whose CST enables gIBSCBS, the same items that receive a vBC
            /// tag.
            /// </summary>
            public decimal Tot_vBC;
            public decimal Tot_vIBSUF;
            public decimal Tot_vIBSMun;
            public decimal Tot_vCBS;
            /// <summary>
            /// Sum of the vItem of every item processed in this run, written as total/vNFTot.
            /// </summary>
            public decimal Tot_vItem;

            /// <summary>
            /// Set once any item has received a new IBSCBS group in this run; the main loop checks
            /// it when it meets an item that already carries IBSCBS.
            /// </summary>
            public bool CST_IBSCBS_Tot;
        }

        
        /// <summary>
        /// Returns false when the parameter is 0, the company is null or its regime is not 3, or
        /// the XML is empty or has no det. It also returns false when whole-document validation
        /// fails or any exception occurs. Otherwise it returns true. On the normal path xml is
        /// replaced with the serialized, updated document.
        /// </summary>
        public static bool AplicarRTC_Autorizacao(ref string xml, WSRow wsrow, Empresa empresa, Func<string, DataRow> itemResolver = null, DataRow rsFallback = null)
        {
            // Becomes true once any item passes the per-item check; only then are the total groups
            // written.
            bool bObter = false;
            // AND-ed with each processed item's Hab_Mono, so a single non-monophasic item is
            // enough to make IBSCBSTot appear.
            bool bVendaMonofasica = true;  // controla se o xml é de venda monofásica.

            try
            {
                // Controls how cProd is matched in the product tables: 0 looks it up as a barcode
                // in es1p, any other value as es1_cod.
                short tipoCodProd = Convert.ToInt16(DBHelper.LerParametro("PDV_NFCE_TIPO_CPROD", true, int.Parse(empresa.Emp_Codigo)));
                int emp = int.Parse(empresa.Emp_Codigo);
                // 0 turns the feature off. 2 validates every item's registration before any
                // change. Any other non-zero value only skips items whose registration fails.
                short validaRTC = Convert.ToInt16(DBHelper.LerParametro("CYDERO_VALIDA_RTC", true, int.Parse(empresa.Emp_Codigo)));
                if (validaRTC == 0)
                {
                    Util.CriarLog("RTC - Parâmetro não habilitado.", "clsRecriar", "AplicarRTC_Autorizacao", false, false, false, false, TipoLog.WSlinear);
                    return false;
                }

                // Only regime 3 companies receive the groups; this exit writes no log line.
                if (empresa == null || empresa.emp_regime != 3)
                    return false;

                if (string.IsNullOrWhiteSpace(xml))
                {
                    Util.CriarLog("RTC - XML vazio ou nulo.", "clsRecriar", "AplicarRTC_Autorizacao", false, false, false, false, TipoLog.WSlinear);
                    return false;
                }

                // Whitespace nodes from the input are kept, so the string written back to xml
                // keeps the original layout around the added nodes.
                var doc = new XmlDocument { PreserveWhitespace = true };
                doc.LoadXml(xml);

                // Namespace padrão da NF-e do XML recebido (importante ao criar novos elementos)
                string ns = doc.DocumentElement?.NamespaceURI ?? string.Empty;

                // Detalhamento dos itens
                var detNodes = doc.SelectNodes("//*[local-name()='det']");
                // local-name() matching finds det elements whatever namespace or prefix the
                // document uses.
                if (detNodes == null || detNodes.Count == 0)
                {
                    Util.CriarLog("RTC - Nenhum produto encontrado no xml.", "clsRecriar", "AplicarRTC_Autorizacao", false, false, false, false, TipoLog.WSlinear);
                    return false;
                }

                // In mode 2, one badly registered item rejects the whole document before any node
                // is touched; the validator logs which cProd failed and why.
                if (validaRTC == 2)
                {
                    
                    if (!ValidarCadastroItensRTC(doc, ns, true, "", tipoCodProd, emp))
                    {
                        Util.CriarLog("RTC - validação de cadastro falhou: Algum iten não cadastrado corretamente.", "clsRecriar", "AplicarRTC_Autorizacao", false, false, false, false, TipoLog.WSlinear);
                        return false;
                    }
                }
                // Para ajuste posterior do infNFe/total/IBSCBSTot somente quando existir ao menos 1 item com IBSCBS
                var acc = new IbscbsTotalsAcc();

                for (int i = 0; i < detNodes.Count; i++)
                {
                    // Non-element nodes are skipped here, while the mode-2 pre-validation rejects
                    // the document for the same case.
                    if (!(detNodes[i] is XmlElement det))
                        continue;

                    // Silent per-item check: an item with incomplete registration gets no IBSCBS
                    // or vItem and adds nothing to the totals.
                    if (!ValidarCadastroItensRTC(null, "", false, GetText(det, "prod", "cProd"), tipoCodProd, emp))
                    {
                        continue;
                    }

                    bObter = true; // te valores no xml para calcular.

                    // imposto
                    XmlNode prodNode = null;
                    // imposto is created when missing so IBSCBS always has a parent; passing ns
                    // keeps the new element in the document's default namespace.
                    var impostoVazio = det.SelectSingleNode("*[local-name()='imposto']") as XmlElement;
                    if (impostoVazio == null)
                    {
                        impostoVazio = doc.CreateElement("imposto", ns);
                        prodNode = det.SelectSingleNode("*[local-name()='prod']");
                        // Puts the new imposto right after prod; when prod is missing or already
                        // last, appending is the only position left.
                        if (prodNode != null && prodNode.NextSibling != null)
                            det.InsertAfter(impostoVazio, prodNode);
                        else
                            det.AppendChild(impostoVazio);
                    }

                    // Se já existir IBSCBS no item, não mexer (ajuste: preservar existente)
                    var ibsExistente = impostoVazio.SelectSingleNode("*[local-name()='IBSCBS']") as XmlElement;
                    if (ibsExistente != null)
                    {
                        Util.CriarLog("RTC - Já existe as tags, então aceito o que foi enviado via PDV.", "clsRecriar", "AplicarRTC_Autorizacao", false, false, false, false, TipoLog.WSlinear);
                        // If no earlier item in this run was given IBSCBS, the method returns true
                        // at once, before serialization, so xml keeps its input text. Once an item
                        // has been changed, later items with existing tags are just skipped.
                        if (!acc.CST_IBSCBS_Tot)
                            return true; // já tem as tags, então não precisa criar.
                        continue;
                    }

                    // vProd do item para cálculo do IBSCBSTot/vIBSUF/vIBSMun/vCBS (como no Python)
                    decimal vProdJson = GetDec(det, "prod", "vProd");
                    // GetDec yields 0 for an absent, blank or unparsable tag, so missing charges
                    // simply drop out of the sums below.
                    decimal vDescJson = GetDec(det, "prod", "vDesc");
                    decimal vFreteJson = GetDec(det, "prod", "vFrete");
                    decimal vSegJson = GetDec(det, "prod", "vSeg");
                    decimal vOutroJson = GetDec(det, "prod", "vOutro");

                    // demais campos – se não tiver no xml, assume 0 (calcular)    
                    decimal vICMSDesonJson = 0m;
                    int indDeduzDesonJson = 0;
                    decimal vICMSSTJson = 0m;
                    decimal vICMSMonoRetenJson = 0m;
                    decimal vFCPSTJson = 0m;
                    decimal vIIJson = 0m;
                    decimal vIPIJson = 0m;
                    decimal vIPIDevolJson = 0m;
                    decimal vServJson = 0m;
                    decimal vPISSTJson = 0m;
                    int indSomaPISSTJson = 0;
                    decimal vCOFINSSTJson = 0m;
                    int indSomaCOFINSSTJson = 0;

                    // With the fixed zeros above, vItem reduces to vProd - vDesc + vFrete + vSeg +
                    // vOutro. For example, vProd 100, vDesc 10 and vFrete 5 give 95.00.
                    decimal vItemJson = CalcVItem(
                        vProdJson, vDescJson, vICMSDesonJson, indDeduzDesonJson, vICMSSTJson, vICMSMonoRetenJson, vFCPSTJson,
                        vFreteJson, vSegJson, vOutroJson, vIIJson, vIPIJson, vIPIDevolJson, vServJson,
                        vPISSTJson, indSomaPISSTJson, vCOFINSSTJson, indSomaCOFINSSTJson
                    );

                    // demais campos – se não tiver no xml, assume 0 (calcular)
                    decimal vPISJson = 0m;
                    decimal vCOFINSJson = 0m;
                    decimal vICMSJson = 0m;
                    decimal vICMSUFDestJson = 0m;
                    decimal vFCPJson = 0m;
                    decimal vFCPUFDestJson = 0m;
                    decimal vICMSMonoJson = 0m;
                    decimal vISSQNJson = 0m;
                    decimal vISJson = 0m;

                    // Takes vICMS from whatever group sits under ICMS (first match). Commas become
                    // dots before an invariant-culture parse, and a failed parse sets vICMSJson to
                    // 0.
                    XmlNode linicms00 = det.SelectSingleNode("*[local-name()='imposto']/*[local-name()='ICMS']/*/*[local-name()='vICMS']");
                    if (linicms00 != null)
                    {
                        decimal.TryParse(linicms00.InnerText.Replace(",", "."), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out vICMSJson);
                    }

                    // Only the prod charges, the discount and vICMS are non-zero here. For
                    // example, vProd 100, vDesc 10 and vICMS 18 give a base of 72. The base is
                    // unrounded; Fmt2 rounds it when written and Round2 when totaled.
                    decimal vBCIBSCBSItem = CalcVBC_IBSCBSItem(
                        vProdJson, vServJson, vFreteJson, vSegJson, vOutroJson, vIIJson, vDescJson,
                        vPISJson, vCOFINSJson, vICMSJson,
                        vICMSUFDestJson, vFCPJson, vFCPUFDestJson,
                        vICMSMonoJson, vISSQNJson, vISJson
                    );

                    string prodCProd =  GetText(det, "prod", "cProd");
                    // cMunFG from ide selects the city whose IBS and CBS rates apply; it is read
                    // from the document for every item.
                    string cMunFGNodeText = LerCampoIde(doc,"cMunFG");

                    // taxas – vindas do banco pelo cProd.
                    var rates = BuscaDadosBanco(prodCProd, cMunFGNodeText, tipoCodProd, emp);

                    // insere IBSCBS e adiciona os tag no item /det/imposto/IBSCBS/
                    AddIBSCBS_Item(doc, impostoVazio, ns, rates, vBCIBSCBSItem, acc);

                    // vItem is written after IBSCBS and overwrites any existing direct vItem child
                    // of det.
                    GarantirTagVItemNoDet(doc, det, ns, vItemJson);

                    // Rounded on each addition, matching the two-decimal vItem values written per
                    // item.
                    acc.Tot_vItem = Round2(acc.Tot_vItem + vItemJson);

                    bVendaMonofasica = bVendaMonofasica && rates.Hab_Mono;

                }

                // adiciona a tag total/IBSCBSTot/* e total/vNFTot - consolidated para os itens acima.
                if (bObter)
                {
                    // The first infNFe anywhere in the document is used. An existing total is
                    // reused; otherwise a new one is appended as infNFe's last child.
                    var infNFe = doc.SelectSingleNode("//*[local-name()='infNFe']") as XmlElement;
                    var total = infNFe.SelectSingleNode("*[local-name()='total']") as XmlElement ?? infNFe.AppendChild(doc.CreateElement("total", ns)) as XmlElement;

                    // When every processed item is monophasic, IBSCBSTot is left out but vNFTot is
                    // still written.
                    if (!bVendaMonofasica)
                        AddIBSCBS_Tot(doc, total, ns, acc);

                    // vNFTot only counts processed items; items skipped by validation or holding
                    // earlier IBSCBS tags contribute nothing.
                    Add_vNFTot(doc, total, ns, acc.Tot_vItem);
                }

                // The ref argument changes only here, after every node change has succeeded.
                xml = doc.OuterXml;

                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including malformed XML from LoadXml or a database error, is
                // logged with its stack trace and turns into false while xml keeps its input
                // value.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "AplicarRTC_Autorizacao", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        /// <summary>
        /// Checks product tax registration against es1 and the NFC-e class list. An item passes
        /// when CST and cClassTrib are non-empty and not "0", and both start with the same
        /// character. cClassTrib must also be in st_cbsibs_classtrib with indnfce = 1. With
        /// bValidaTodosItens true it walks every det in doc and logs the first failure with
        /// document identifiers. With false it checks only codProd and fails without logging.
        /// </summary>
        private static bool ValidarCadastroItensRTC(XmlDocument doc = null, string ns = "", bool bValidaTodosItens = true, string codProd = "", short tipoCodProd = 1, int codFilial = 1)
        {
            try
            {

                if (bValidaTodosItens)
                {
                    // Built once and appended to every failure message so a log line can be tied
                    // to a specific document.
                    string strComplementoLog = RetornaComplementoLog(doc);

                    // The allowed codes arrive as one ';'-joined string. Splitting, trimming and
                    // stripping leading commas turns "000001; 000002" into two entries. Ordinal
                    // comparison means a registry value must match exactly, without the
                    // zero-padding BuscaDadosBanco applies.
                    var vClassTribNFCe = new HashSet<string>(((Convert.ToString(DBHelper.LerNome("st_cbsibs_classtrib", "indnfce = 1", "group_concat(trim(cclasstrib), ';')"))
                        ?? "")
                            .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                            .Select(s => s.Trim().TrimStart(','))),
                                StringComparer.Ordinal);

                    var detNodes = doc.SelectNodes("//*[local-name()='det']");
                    if (detNodes == null || detNodes.Count == 0)
                        return false;

                    for (int i = 0; i < detNodes.Count; i++)
                    {
                        // Unlike the main loop, which skips them, a non-element det fails the
                        // whole validation here.
                        if (!(detNodes[i] is XmlElement det))
                            return false;

                        var _cProd = GetText(det, "prod", "cProd");
                        if (string.IsNullOrWhiteSpace(_cProd))
                        {
                            Util.CriarLog("RTC - validação de cadastro falhou: Item sem cProd na posição " + (i + 1).ToString() + " " + strComplementoLog, "clsRecriar", "ValidarCadastroItensRTC", false, false, false, false, TipoLog.WSlinear);
                            return false;
                        }

                        // Both values are looked up by product code and company; when tipoCodProd
                        // is 0 they are replaced by lookups through es1p barcodes joined to es1.
                        string cst = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(_cProd) + " and es1_empresa = " + codFilial.ToString() , "es1_cstcbs")) ?? "";
                        string cClassTrib = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(_cProd) + " and es1_empresa = " + codFilial.ToString(), "es1_cclasstrib")) ?? "";
                        if (tipoCodProd == 0)
                        {
                            cst = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(_cProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cstcbs")) ?? "";
                            cClassTrib = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(_cProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cclasstrib")) ?? "";
                        }

                        // All checks use trimmed values. Empty values are rejected before the
                        // first-character comparison, so Substring(0, 1) always has a character to
                        // take.
                        string cstTrim = (cst ?? string.Empty).Trim();
                        string cClassTribTrim = (cClassTrib ?? string.Empty).Trim();

                        // CST vazio ou 0 -> erro
                        if (string.IsNullOrEmpty(cstTrim) || cstTrim == "0")
                        {
                            Util.CriarLog("RTC - validação de cadastro falhou: cProd " + _cProd + ": CST vazio / 0 " + strComplementoLog, "clsRecriar", "ValidarCadastroItensRTC", false, false, false, false, TipoLog.WSlinear);
                            return false; 
                        }

                        // ClassTrib vazio ou 0 -> erro
                        if (string.IsNullOrEmpty(cClassTribTrim) || cClassTribTrim == "0")
                        {
                            Util.CriarLog("RTC - validação de cadastro falhou: ClassTrib vazio/0 com CST informado " + strComplementoLog, "clsRecriar", "ValidarCadastroItensRTC", false, false, false, false, TipoLog.WSlinear);
                            return false; 
                        }

                        // Regra: o primeiro caractere de CST e ClassTrib devem ser iguais
                        if (cstTrim.Substring(0, 1) != cClassTribTrim.Substring(0, 1))
                        {
                            Util.CriarLog($"RTC - validação de cadastro falhou: cProd {_cProd}: divergência entre início do CST ({cstTrim}) e ClassTrib ({cClassTribTrim}) {strComplementoLog}", "clsRecriar", "ValidarCadastroItensRTC", false, false, false, false, TipoLog.WSlinear);
                            return false;
                        }

                        // Valida em st_cbsibs_classtrib: cclasstrib precisa existir e indnfce = 1 (NFC-e)
                        if (!vClassTribNFCe.Contains(cClassTribTrim))
                        {
                            Util.CriarLog($"RTC - validação de cadastro falhou: cProd: {_cProd} CST: {cstTrim} cclasstrib: {cClassTribTrim} - não aceito para NFC-e (st_cbsibs_classtrib.indnfce <> 1) {strComplementoLog}", "clsRecriar", "ValidarCadastroItensRTC", false, false, false, false, TipoLog.WSlinear);
                            return false;
                        }
                    }
                }
                else
                {
                    // Single-item mode used by the main loop; an empty code fails at once and no
                    // branch here writes a log.
                    if (codProd == "")
                        return false;

                    // Rebuilt on every call, so the main loop reads st_cbsibs_classtrib once per
                    // item.
                    var vClassTribNFCe = new HashSet<string>(((Convert.ToString(DBHelper.LerNome("st_cbsibs_classtrib", "indnfce = 1", "group_concat(trim(cclasstrib), ';')"))
                        ?? "")
                            .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                            .Select(s => s.Trim().TrimStart(','))),
                                StringComparer.Ordinal);

                    // Same lookup order as the multi-item branch: product code first, barcode join
                    // when tipoCodProd is 0.
                    string cst = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(codProd) + " and es1_empresa = " + codFilial.ToString(), "es1_cstcbs")) ?? "";
                    string cClassTrib = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(codProd) + " and es1_empresa = " + codFilial.ToString(), "es1_cclasstrib"))  ?? "";
                    if (tipoCodProd == 0)
                    {
                        cst = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(codProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cstcbs")) ?? "";
                        cClassTrib = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(codProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cclasstrib")) ?? "";
                    }

                    string cstTrim = (cst ?? string.Empty).Trim();
                    string cClassTribTrim = (cClassTrib ?? string.Empty).Trim();

                    if (string.IsNullOrEmpty(cstTrim) || cstTrim == "0")
                        return false;

                    if (string.IsNullOrEmpty(cClassTribTrim) || cClassTribTrim == "0")
                        return false;

                    // Same rule as above: CST and class code must begin with the same character.
                    if (cstTrim.Substring(0,1) != cClassTribTrim.Substring(0,1))
                        return false;

                    if (!vClassTribNFCe.Contains(cClassTribTrim))
                        return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                // An exception counts as failed validation, so the caller treats the item or
                // document as not registered.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "ValidarCadastroItensRTC", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }
        /// <summary>
        /// Builds the log suffix " - Id = ... - cNF = ... - nNF = ... - dhEmi = ..." from infNFe's
        /// Id attribute and ide fields. Missing values stay empty, and any exception yields "".
        /// </summary>
        private static string RetornaComplementoLog(XmlDocument doc)
        {
            try
            {
                var infNFe = doc.SelectSingleNode("//*[local-name()='infNFe']") as XmlElement;
                string idValor = (infNFe != null && infNFe.HasAttribute("Id")) ? infNFe.GetAttribute("Id") : "";

                string cnf = BuscaValores(doc, "cNF");
                string nnf = BuscaValores(doc, "nNF");
                string dhemi = BuscaValores(doc, "dhEmi");

                return " - Id = " + idValor + " - cNF = " + cnf + " - nNF = " +nnf + " - dhEmi = " + dhemi;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Turns an item's registration into rates. CST and class code come from es1, by product
        /// code or, when tipoCodProd is 0, by barcode. Flags come from st_cbsibs_cst by the padded
        /// CST. City rates come from cidades by IBGE code, and reductions from st_cbsibs_classtrib
        /// by the padded class code.
        /// </summary>
        private static IbscbsRates BuscaDadosBanco(string cProd, string cMunFG, short tipoCodProd = 1, int codFilial = 1)
        {

            var r = new IbscbsRates();
            // ?. keeps a null input as null instead of calling Trim on it; PreencheN and Q later
            // treat null as empty.
            cProd = Convert.ToString(cProd)?.Trim();
            cMunFG = Convert.ToString(cMunFG)?.Trim();

            // Local quoting helper with the same rule as the static Q method.
            Func<string, string> Q = s =>
                "'" + (Convert.ToString(s) ?? "").Replace("\\", "\\\\").Replace("'", "''") + "'";

            string cst = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(cProd) + " and es1_empresa = " + codFilial.ToString(), "es1_cstcbs"));
            string cClassTrib = Convert.ToString(DBHelper.LerNome("es1", "es1_cod = " + Q(cProd) + " and es1_empresa = " + codFilial.ToString(), "es1_cclasstrib"));
            if (tipoCodProd == 0)
            {
                cst = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(cProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cstcbs"));
                cClassTrib = Convert.ToString(DBHelper.LerNome("es1 e INNER JOIN es1p p ON p.es1_cod = e.es1_cod", "p.es1_codbarra = " + Q(cProd) + " and e.es1_empresa = " + codFilial.ToString(), "es1_cclasstrib"));
            }

            // Zero-padding means a stored "1" is looked up as "001", and a class code keeps only
            // its rightmost six characters.
            r.CST = PreencheN(cst, 3);
            r.ClassTrib = PreencheN(cClassTrib, 6);

            // Each flag is true only when the column converts to exactly 1; any other value leaves
            // it false.
            int ind_gred = Convert.ToInt32(DBHelper.LerNome("st_cbsibs_cst", "cst = " + Q(r.CST), "ind_gred", "N"));
            r.Hab_gRed = (ind_gred == 1);

            int ind_gIbsCbs = Convert.ToInt32(DBHelper.LerNome("st_cbsibs_cst", "cst = " + Q(r.CST), "ind_gibscbs", "N"));
            r.Hab_gIbsCbs = (ind_gIbsCbs == 1);

            int ind_gMono = Convert.ToInt32(DBHelper.LerNome("st_cbsibs_cst", "cst = " + Q(r.CST), "ind_gibscbsmono", "N"));
            r.Hab_Mono = (ind_gMono == 1);


            // 2) alíquotas do município (pois agora, vamos somar a alíquota com o imposto)
            if (r.Hab_gIbsCbs)
            {
                // Rates are keyed by the cMunFG IBGE code and read only when gIBSCBS is enabled;
                // otherwise the amounts computed later are all 0.
                r.pIBSUF = Convert.ToDecimal(DBHelper.LerNome("cidades", "ibge = " + Q(cMunFG), "aliq_ibs_uf"));
                r.pIBSMun = Convert.ToDecimal(DBHelper.LerNome("cidades", "ibge = " + Q(cMunFG), "aliq_ibs_mun"));
                r.pCBS = Convert.ToDecimal(DBHelper.LerNome("cidades", "ibge = " + Q(cMunFG), "aliq_cbs"));
            }
            else
            {
                r.pIBSUF = 0;
                r.pIBSMun = 0;
                r.pCBS = 0;
            }

            // 3) reduções (% do imposto)
            decimal.TryParse(DBHelper.LerNome("st_cbsibs_classtrib","cclasstrib = " + Q(r.ClassTrib),"predibs"), out r.pRedAliqUF);
            // As with predibs above, a value that fails to parse leaves the reduction at 0, so the
            // full rate applies.
            decimal.TryParse(DBHelper.LerNome("st_cbsibs_classtrib","cclasstrib = " + Q(r.ClassTrib),"predcbs"), out r.pRedAliqCBS);

            return r;
        }

        /// <summary>
        /// Rounds half away from zero, so 2.345 becomes 2.35 and -2.345 becomes -2.35; used for
        /// every amount and running total.
        /// </summary>
        private static decimal Round2(decimal v)
        {
            return Math.Round(v, 2, MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Always two decimals with a dot separator, independent of the current culture, e.g. 72
        /// gives "72.00".
        /// </summary>
        private static string Fmt2(decimal v)
        {
            return Round2(v).ToString("0.00", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Four-decimal form used for percentages, e.g. 0.1 gives "0.1000" and 0.04 gives "0.0400".
        /// </summary>
        private static string Fmt4(decimal v)
        {
            return Math.Round(v, 4, MidpointRounding.AwayFromZero).ToString("0.0000", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Adds product, service, freight, insurance, other and import-duty values, subtracts the
        /// discount and the listed taxes, then adds vIS. The result is not rounded and becomes
        /// negative if the deductions exceed the additions.
        /// </summary>
        public static decimal CalcVBC_IBSCBSItem(
            decimal vProd = 0m,
            decimal vServ = 0m,
            decimal vFrete = 0m,
            decimal vSeg = 0m,
            decimal vOutro = 0m,
            decimal vII = 0m,
            decimal vDesc = 0m,
            decimal vPIS = 0m,
            decimal vCOFINS = 0m,
            decimal vICMS = 0m,
            decimal vICMSUFDest = 0m,
            decimal vFCP = 0m,
            decimal vFCPUFDest = 0m,
            decimal vICMSMono = 0m,
            decimal vISSQN = 0m,
            decimal vIS = 0m
        )
        {
            return
                (vProd + vServ + vFrete + vSeg + vOutro + vII
                - vDesc
                - vPIS - vCOFINS - vICMS - vICMSUFDest - vFCP - vFCPUFDest - vICMSMono - vISSQN
                + vIS);
        }
        /// <summary>
        /// Starts from vProd - vDesc and adds ST, retained monophasic ICMS and FCP-ST, then the
        /// extra charges. Desonerated ICMS is subtracted only when indDeduzDeson is 1. PIS and
        /// COFINS ST are added only when their indicators are 1. The result is rounded to cents.
        /// </summary>
        public static decimal CalcVItem(
            // obrigatórios
            decimal vProd = 0m,
            decimal vDesc = 0m,
            decimal vICMSDeson = 0m,
            int indDeduzDeson = 0,          // 0 = não deduz, 1 = deduz
            decimal vICMSST = 0m,
            decimal vICMSMonoReten = 0m,
            decimal vFCPST = 0m,

            // entram se != 0
            decimal vFrete = 0m,
            decimal vSeg = 0m,
            decimal vOutro = 0m,
            decimal vII = 0m,
            decimal vIPI = 0m,
            decimal vIPIDevol = 0m,
            decimal vServ = 0m,

            // "regime especial" (como no Python)
            decimal vPISST = 0m,
            int indSomaPISST = 0,
            decimal vCOFINSST = 0m,
            int indSomaCOFINSST = 0
        )
        {
            decimal vItem = 0m;

            // base (sinais como no Python)
            vItem += (vProd - vDesc);                  // obrigatório
            vItem += vICMSST;                          // obrigatório
            vItem += vICMSMonoReten;                   // obrigatório
            vItem += vFCPST;                           // obrigatório

            // condicionais (só entra se != 0)
            if (vFrete != 0) vItem += vFrete;
            if (vSeg != 0) vItem += vSeg;
            if (vOutro != 0) vItem += vOutro;
            if (vII != 0) vItem += vII;
            if (vIPI != 0) vItem += vIPI;
            if (vIPIDevol != 0) vItem += vIPIDevol;
            if (vServ != 0) vItem += vServ;

            // deduções
            if (indDeduzDeson == 1) vItem -= vICMSDeson;

            // PIS/COFINS ST (como no Python, só entram se o indicador = 1)
            if (indSomaPISST == 1) vItem += vPISST;
            if (indSomaCOFINSST == 1) vItem += vCOFINSST;

            return Round2(vItem);
        }

        private static void AddIBSCBS_Item(XmlDocument doc, XmlElement nodoImposto, string ns, IbscbsRates r, decimal vBC, IbscbsTotalsAcc acc)
        {

            // The effective rate is the nominal rate cut by the reduction percentage. For example,
            // pIBSUF 0.1 with pRedAliqUF 60 gives 0.1 - 0.06 = 0.04.
            decimal pIBSUF_Efet = r.pIBSUF - (r.pIBSUF * r.pRedAliqUF / 100m);
            decimal pIBSMun_Efet = r.pIBSMun - (r.pIBSMun * r.pRedAliqUF / 100m);
            decimal pCBS_Efet = r.pCBS - (r.pCBS * r.pRedAliqCBS / 100m);

            // Each amount is the base times the effective percentage, rounded to cents. For
            // example, vBC 72 with pCBS_Efet 0.9 gives 0.648, written as 0.65.
            decimal vIBS_UF = Round2(vBC * (pIBSUF_Efet / 100m));
            decimal vIBS_Mun = Round2(vBC * (pIBSMun_Efet / 100m));
            decimal vCBS = Round2(vBC * (pCBS_Efet / 100m));
            // vIBS is the sum of the already-rounded UF and municipal parts, so it always equals
            // their displayed sum.
            decimal vIBS   = Round2(vIBS_UF + vIBS_Mun);

            // The base enters the total only when gIBSCBS is written; the tax totals are always
            // added but are 0 when rates were not loaded.
            if (r.Hab_gIbsCbs)
                acc.Tot_vBC = Round2(acc.Tot_vBC + vBC);
            acc.Tot_vIBSUF = Round2(acc.Tot_vIBSUF + vIBS_UF);
            acc.Tot_vIBSMun = Round2(acc.Tot_vIBSMun + vIBS_Mun);
            acc.Tot_vCBS = Round2(acc.Tot_vCBS + vCBS);
            // Marks that this run has changed at least one item, which the main loop relies on
            // when it meets existing tags.
            acc.CST_IBSCBS_Tot = true;

            // IBSCBS becomes imposto's last child; CST and cClassTrib are always written, whatever
            // the flags.
            var ibscbs = doc.CreateElement("IBSCBS", ns);
            nodoImposto.AppendChild(ibscbs);

            var cst = doc.CreateElement("CST", ns);
            cst.InnerText = r.CST;
            ibscbs.AppendChild(cst);

            var cClassTrib = doc.CreateElement("cClassTrib", ns);
            cClassTrib.InnerText = r.ClassTrib;
            ibscbs.AppendChild(cClassTrib);

            // Child order follows the append sequence: vBC, gIBSUF, gIBSMun, vIBS, gCBS. Inside
            // each group the order is nominal rate, optional gRed, then the amount.
            if (r.Hab_gIbsCbs)
            {
                var gIBSCBS = doc.CreateElement("gIBSCBS", ns);
                ibscbs.AppendChild(gIBSCBS);

                gIBSCBS.AppendChild(doc.CreateElement("vBC", ns)).InnerText = Fmt2(vBC);

                // gIBSUF
                var gIBSUF = doc.CreateElement("gIBSUF", ns);
                gIBSCBS.AppendChild(gIBSUF);


                // The nominal rate is written here; the reduced rate appears only inside gRed when
                // Hab_gRed is set.
                gIBSUF.AppendChild(doc.CreateElement("pIBSUF", ns)).InnerText = Fmt4(r.pIBSUF);
                if (r.Hab_gRed)
                {
                    var gRed = doc.CreateElement("gRed", ns);
                    gIBSUF.AppendChild(gRed);
                    gRed.AppendChild(doc.CreateElement("pRedAliq", ns)).InnerText = Fmt4(r.pRedAliqUF);
                    gRed.AppendChild(doc.CreateElement("pAliqEfet", ns)).InnerText = Fmt4(pIBSUF_Efet);
                }

                gIBSUF.AppendChild(doc.CreateElement("vIBSUF", ns)).InnerText = Fmt2(vIBS_UF);

                // gIBSMun
                var gIBSMun = doc.CreateElement("gIBSMun", ns);
                gIBSCBS.AppendChild(gIBSMun);

                
                gIBSMun.AppendChild(doc.CreateElement("pIBSMun", ns)).InnerText = Fmt4(r.pIBSMun);
                if (r.Hab_gRed)
                {
                    var gRed = doc.CreateElement("gRed", ns);
                    gIBSMun.AppendChild(gRed);
                    gRed.AppendChild(doc.CreateElement("pRedAliq", ns)).InnerText = Fmt4(r.pRedAliqUF);
                    gRed.AppendChild(doc.CreateElement("pAliqEfet", ns)).InnerText = Fmt4(pIBSMun_Efet);
                }
                gIBSMun.AppendChild(doc.CreateElement("vIBSMun", ns)).InnerText = Fmt2(vIBS_Mun);

                gIBSCBS.AppendChild(doc.CreateElement("vIBS", ns)).InnerText = Fmt2(vIBS);

                // gCBS
                var gCBS = doc.CreateElement("gCBS", ns);
                gIBSCBS.AppendChild(gCBS);

                
                gCBS.AppendChild(doc.CreateElement("pCBS", ns)).InnerText = Fmt4(r.pCBS);
                if (r.Hab_gRed)
                {
                    var gRed = doc.CreateElement("gRed", ns);
                    gCBS.AppendChild(gRed);
                    gRed.AppendChild(doc.CreateElement("pRedAliq", ns)).InnerText = Fmt4(r.pRedAliqCBS);
                    gRed.AppendChild(doc.CreateElement("pAliqEfet", ns)).InnerText = Fmt4(pCBS_Efet);
                }
                gCBS.AppendChild(doc.CreateElement("vCBS", ns)).InnerText = Fmt2(vCBS);
            }
        }

        /// <summary>
        /// Reuses an existing direct vItem child of det or appends one at its end, then sets the
        /// text to two decimals.
        /// </summary>
        private static void GarantirTagVItemNoDet(XmlDocument doc, XmlElement det, string ns, decimal vItem)
        {
            var vItemNode = det.SelectSingleNode("*[local-name()='vItem']") as XmlElement;
            if (vItemNode == null)
            {
                vItemNode = doc.CreateElement("vItem", ns);
                det.AppendChild(vItemNode);
            }
            vItemNode.InnerText = Fmt2(vItem);
        }

        /// <summary>
        /// Appends a new IBSCBSTot to total on every call, using the accumulated base and amounts.
        /// The deferred, returned and presumed-credit fields are always written as 0.00.
        /// </summary>
        private static void AddIBSCBS_Tot(XmlDocument doc, XmlElement nodoTotal, string ns, IbscbsTotalsAcc acc)
        {
            var ibsTot = doc.CreateElement("IBSCBSTot", ns);
            nodoTotal.AppendChild(ibsTot);

            ibsTot.AppendChild(doc.CreateElement("vBCIBSCBS", ns)).InnerText = Fmt2(acc.Tot_vBC);
                              

            var gIBS = doc.CreateElement("gIBS", ns);
            ibsTot.AppendChild(gIBS);

            var gIbsUF = doc.CreateElement("gIBSUF", ns);
            gIBS.AppendChild(gIbsUF);

            gIbsUF.AppendChild(doc.CreateElement("vDif", ns)).InnerText = Fmt2(0m);
            gIbsUF.AppendChild(doc.CreateElement("vDevTrib", ns)).InnerText = Fmt2(0m);
            gIbsUF.AppendChild(doc.CreateElement("vIBSUF", ns)).InnerText = Fmt2(acc.Tot_vIBSUF);

            var gIBSMun = doc.CreateElement("gIBSMun", ns);
            gIBS.AppendChild(gIBSMun);

            gIBSMun.AppendChild(doc.CreateElement("vDif", ns)).InnerText = Fmt2(0m);
            gIBSMun.AppendChild(doc.CreateElement("vDevTrib", ns)).InnerText = Fmt2(0m);
            gIBSMun.AppendChild(doc.CreateElement("vIBSMun", ns)).InnerText = Fmt2(acc.Tot_vIBSMun);

            // Rounded from the already-rounded UF and municipal totals, mirroring the per-item
            // vIBS rule.
            var vIBS = Round2(acc.Tot_vIBSUF + acc.Tot_vIBSMun);
            gIBS.AppendChild(doc.CreateElement("vIBS", ns)).InnerText = Fmt2(vIBS);

            gIBS.AppendChild(doc.CreateElement("vCredPres", ns)).InnerText = Fmt2(0m);
            gIBS.AppendChild(doc.CreateElement("vCredPresCondSus", ns)).InnerText = Fmt2(0m);

            var gCBS = doc.CreateElement("gCBS", ns);
            ibsTot.AppendChild(gCBS);

            gCBS.AppendChild(doc.CreateElement("vDif", ns)).InnerText = Fmt2(0m);
            gCBS.AppendChild(doc.CreateElement("vDevTrib", ns)).InnerText = Fmt2(0m);
            gCBS.AppendChild(doc.CreateElement("vCBS", ns)).InnerText = Fmt2(acc.Tot_vCBS);
            gCBS.AppendChild(doc.CreateElement("vCredPres", ns)).InnerText = Fmt2(0m);
            gCBS.AppendChild(doc.CreateElement("vCredPresCondSus", ns)).InnerText = Fmt2(0m);
        }

        /// <summary>
        /// Reuses a direct vNFTot child of total or appends one, then writes the amount with two
        /// decimals.
        /// </summary>
        private static void Add_vNFTot(XmlDocument doc, XmlElement nodoTotal, string ns, decimal vNFTot)
        {
            var v = nodoTotal.SelectSingleNode("*[local-name()='vNFTot']") as XmlElement;
            if (v == null)
                v = nodoTotal.AppendChild(doc.CreateElement("vNFTot", ns)) as XmlElement;

            v.InnerText = Fmt2(vNFTot);
        }

        /// <summary>
        /// Returns the trimmed text of the first matching parent/child pair under det, or null when
        /// either element is missing.
        /// </summary>
        private static string GetText(XmlElement det, string parentLocal, string childLocal)
        {
            var node = det.SelectSingleNode($"*[local-name()='{parentLocal}']/*[local-name()='{childLocal}']") as XmlElement;
            return node?.InnerText?.Trim();
        }

        /// <summary>
        /// Tries invariant culture first and pt-BR only if that fails; missing, blank or unparsable
        /// text returns 0.
        /// </summary>
        private static decimal GetDec(XmlElement det, string parentLocal, string childLocal)
        {
            string txt = GetText(det, parentLocal, childLocal);
            if (string.IsNullOrWhiteSpace(txt)) return 0m;

            if (decimal.TryParse(txt, NumberStyles.Any, CultureInfo.InvariantCulture, out var d)) return d;
            if (decimal.TryParse(txt, NumberStyles.Any, new CultureInfo("pt-BR"), out d)) return d;
            return 0m;
        }

        /// <summary>
        /// Left-pads with zeros, then keeps the rightmost n characters. For example, "1" with n 3
        /// gives "001", "12345" gives "345", and null gives "000".
        /// </summary>
        private static string PreencheN(string s, int n)
        {
            s = (s ?? "").Trim().PadLeft(n, '0');
            return (s.Length <= n) ? s : s.Substring(s.Length - n);
        }

        /// <summary>
        /// Reads a child of infNFe/ide, trimmed, or null when absent; used for cMunFG.
        /// </summary>
        private static string LerCampoIde(XmlDocument doc, string childLocal)
        {

            var node = doc.SelectSingleNode($"//*[local-name()='infNFe']/*[local-name()='ide']/*[local-name()='{childLocal}']") as XmlElement;
            return node?.InnerText?.Trim();

        }

        /// <summary>
        /// Wraps a value in single quotes for SQL text, doubling single quotes and backslashes. For
        /// example, a'b becomes 'a''b', and null becomes ''.
        /// </summary>
        private static string Q(string s)
        {
            if (s == null) s = string.Empty;
            return "'" + s.Replace("\\", "\\\\").Replace("'", "''") + "'";
        }
        /// <summary>
        /// Unlike LerCampoIde, this matches any ide element and returns its raw untrimmed text, or
        /// "" when absent.
        /// </summary>
        private static string BuscaValores(XmlDocument doc, string tagName)
        {
            var node = doc.SelectSingleNode($"//*[local-name()='ide']/*[local-name()='{tagName}']");
            return node == null ? "" : node.InnerText;
        }

    }

}
