/*
 * Rebuilds NFC-e XML documents for one store from its MySQL log tables. A filter query picks the
 * logged documents, and for each one the sale header, customer, items, taxes, payments and extra
 * text are read from monthly tables and written in order into a temporary file with XmlTextWriter.
 * Running totals, the customer data and the payment sums are kept in locals while a document is
 * written, because the total, pag and infAdic groups at the end are built from them. Failures set
 * objRetorno.cStat, xMotivo and strErros and return false. With a protocol string the document is
 * signed and wrapped in nfeProc; without one the unsigned document is moved to PathFile.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;
using VelleTo;
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.NFCe_XML;
using EvneNex.Services;
using static EvneNex.Util;
namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        /// <summary>
        /// Returns true once every row chosen by Filtros_LogCFe has been written to a file, and
        /// false at the first failing lookup. chv_nfce returns the key of the last document
        /// processed, which may have been rewritten below. bMSG turns every MessageBox on or off,
        /// so false lets the method run without a user. PathFile is the final file path.
        /// Str_xmlProt, when given, is the protocol joined to the signed document. ID and the
        /// padded filters only reach the query built by Filtros_LogCFe.
        /// </summary>
        public bool RecriarXMLMYSQL_LOGCFe(ref string chv_nfce, ref dynamic objRetorno, ref string strErros, string sLoja, string sCaixa, string sSerie, string sNF = "", string sRV = "", bool bMSG = true, string sDataInicio = "", string sDataFinal = "", string sVersaoLayout = "4.00", int iTPAmb = 1, string PathFile = "", string Str_xmlProt = "", long ID = 0)
        {
            // executar gates the whole run. The month check can clear it, and the else branch at
            // the very end then returns false without setting any cStat.
            bool executar = true;
            XmlDocument xmlRecriar = new XmlDocument();
            xmlRecriar.PreserveWhitespace = false;
            string sDadosCPROD = "";
            string sDadosNomeCFOP = "";
            string sIndPag = "";
            DataTable dtClientes;
            DataTable dtLogCFe;
            DataTable dtLogTef;
            DataTable dtItens;
            DataRow drLogCliente = null;
            int iTamanhoDescricao = 0;
            Empresa emp = null;
            bool utilizaStatusDev = false;
            // Read once without a store argument. The value "0" makes cProd the padded barcode,
            // and any non-empty value is appended to verProc, so changing this parameter changes
            // two elements of every document.
            string sTipoCProdPDV = DBHelper.LerParametro("PDV_NFCE_TIPO_CPROD");
            // Declared outside both loops, so these keep their values from one item to the next.
            // bBeneficioFiscal is reassigned per item only in the regime 2 or 3 branch, and
            // dValorBeneficio is recomputed only while bBeneficioFiscal is true.
            bool bBeneficioFiscal = false;
            decimal dValorBeneficio = 0;
            string csql;
            string sDadosGTIN;
            // sAuxArq and sTabelaDados are set per document, and the cleanup after the loop and in
            // the catch works on whatever names they hold at that moment.
            string sAuxArq = "";
            string sTabelaDados = "";
            bool bDelivery = false;
            bool bAtacarejo = false;
            strErros = "";
            // objRetorno gets a new retEnvEvento before any check, so callers always receive a
            // fresh object. Only the failure paths fill its cStat and xMotivo; a successful run
            // leaves them as constructed.
            objRetorno = new retEnvEvento();
            // The CFOP table is loaded once per call and passed to BackCFOP for every item of
            // every document.
            CFOPRecriarXML CFOP = CFOPRecriarXML.LoodCFOP();
            // An empty or null layout falls back to "4.00". Only "3.10" and "4.00" have branches
            // in the cEAN, cEANTrib and payment switches, so any other text writes none of those
            // elements and no pag group.
            if (string.IsNullOrEmpty(sVersaoLayout)) {
                sVersaoLayout = "4.00";
            }

            // The range check runs only when sDataFinal is given and compares just the two-digit
            // month text of each date. It runs before the try, so an sDataInicio or sDataFinal
            // that does not parse throws straight to the caller.
            if (sDataFinal != "")
            {
                if (Convert.ToDateTime(sDataInicio).ToString("MM") != Convert.ToDateTime(sDataFinal).ToString("MM"))
                {
                    if(bMSG)
                    {
                        // The warning appears only when bMSG is true. Either way executar is
                        // cleared and nothing is generated.
                        MessageBox.Show("As Datas devem ser informadas apenas do mesmo mês. Verifique!");
                    }
                    executar = false;
                }
            }

            // Only the folder of PathFile is created here. The file itself is deleted and written
            // once a document is complete, and File.Move and SalvarXML both need this folder to
            // exist.
            if (!string.IsNullOrEmpty(PathFile))
            {
                string sDirArquivo = Path.GetDirectoryName(PathFile);
                if (!Directory.Exists(sDirArquivo)) {
                    Directory.CreateDirectory(sDirArquivo);
                }
            }

            // Read for this store and used only as a switch: 0 cuts xProd to 24 characters and any
            // other value to 38. Convert.ToInt16 throws on non-numeric text, and since this is
            // outside the try the exception reaches the caller.
            iTamanhoDescricao = Convert.ToInt16(DBHelper.LerParametro("PROD_DESC_REDUZIDA_39POSICOES", true, Convert.ToInt32(sLoja)));
            // IndexOf finds "28" anywhere in the text, so "5,28" and "128" both turn
            // utilizaStatusDev on. That flag lets the packaging description from es1a replace the
            // normal product description in xProd.
            if (DBHelper.LerParametro("X_CUSTOMIZAR", false, Convert.ToInt32(sLoja)).ToString().IndexOf("28", 0) > -1)
            {
                utilizaStatusDev = true;
            }
            else
            {
                utilizaStatusDev = false;
            }
            // Zero padding sets the widths that the filter query expects. Store "1" becomes "001",
            // NF "123" becomes "000000123" (9 digits) and RV "45" becomes "00000045" (8 digits).
            // Caixa and serie get 3 digits and are padded only when given, so an empty filter
            // stays empty.
            sLoja = sLoja.PadLeft(3, '0');
            if (!string.IsNullOrEmpty(sCaixa))
            {
                sCaixa = sCaixa.PadLeft(3, '0');
            }
            if (!string.IsNullOrEmpty(sSerie))
            {
                sSerie = sSerie.PadLeft(3, '0');
            }
            if (!string.IsNullOrEmpty(sNF))
            {
                sNF = sNF.PadLeft(9, '0');
            }
            if (!string.IsNullOrEmpty(sRV))
            {
                sRV = sRV.PadLeft(8, '0');
            }
            if (executar)
            {
                try
                {
                    // sBase holds the temporary .tmp files and the Recriar_XML folder named in the
                    // final message. It is read inside the try, so a failure here is reported as
                    // cStat 9999.
                    string sBase = clsGeralBM.RetornaDiretorioBase();
                    // Filtros_LogCFe builds the selection query in csql from the padded filters,
                    // the date range and ID. Its second output, sDadosGTIN, is later used only to
                    // hold payment codes.
                    Filtros_LogCFe(sLoja, sCaixa, sSerie, sNF, sRV, sDataInicio, sDataFinal, ID, out csql, out sDadosGTIN);
                    Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " iniciando recriação csql = " + csql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                    // Each row of dtLogCFe is one logged document. The loop reads its dt_doc,
                    // caixa, rv, num_cfe, serie, cod_sit, chv_cfe and cnpj_cpf columns, so the
                    // query must return all of them.
                    dtLogCFe = BaseModel.ExecutaQueryDT(csql);
                    emp = Empresa.LocalizarPorCodigo(Convert.ToInt32(sLoja));
                    // reducaobase is true only for a store whose UF is GO, DF, SC or ES. It is
                    // computed before the emp null check, hence the guard. For those UFs the ICMS
                    // benefit block below is entered only when the benefit value is positive.
                    bool reducaobase = emp != null && new string[] { "GO", "DF", "SC", "ES" }.Contains(emp.UF.ToString());
                    // An empty result gives cStat 9014 and stops. A null result passes this test;
                    // if the store is found, it fails at the foreach below and ends in the general
                    // catch with cStat 9999.
                    if (dtLogCFe != null && dtLogCFe.Rows.Count == 0)
                    {
                        objRetorno.cStat = 9014;
                        objRetorno.xMotivo = "Recriar XML - Sem registro na tabela do CydeRo ou com inconsistencia";
                        strErros = objRetorno.xMotivo;
                        if (dtLogCFe != null)
                        {
                            dtLogCFe.Dispose();
                        }
                        if (bMSG)
                        {
                            MessageBox.Show(strErros);
                        }
                        Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criado - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        return false;
                    }
                    // A store code with no Empresa row gives cStat 9017. No file or scratch table
                    // exists yet, so there is nothing to clean up.
                    if (emp == null)
                    {
                        objRetorno.cStat = 9017;
                        objRetorno.xMotivo = "Recriar XML - Não foi possível localizar a empresa";
                        strErros = objRetorno.xMotivo;
                        Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criado - Não foi possível localizar registro na tabela empresa.", "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        if (bMSG)
                        {
                            MessageBox.Show(strErros);
                        }
                        return false;
                    }
                    // Each pass builds one document in this order: sale header, key, ide, emit,
                    // dest, items, totals, transp, pag, infAdic, then signing or saving. Every
                    // failing lookup returns false at once, so rows after a failed one are not
                    // processed.
                    foreach (DataRow drDestaque in dtLogCFe.Rows)
                    {
                        // Per-document running totals for ICMSTot, summed item by item and written
                        // after the det loop. destot becomes vProd, desdesc vDesc, desacres
                        // vOutro, desfrete vFrete, desbcicms and desicms the ICMS base and value,
                        // icmsdeson vICMSDeson, despis and descofins the PIS and COFINS totals,
                        // and the three destrib values the approximate taxes.
                        decimal destot = 0;
                        decimal desdesc = 0;
                        decimal desacres = 0;
                        decimal despis = 0;
                        decimal descofins = 0;
                        decimal desicms = 0;
                        decimal desbcicms = 0;
                        decimal destribfed = 0;
                        decimal destribest = 0;
                        decimal destribmun = 0;
                        decimal desfcpst = 0;
                        decimal desvalor = 0;
                        decimal icmsdeson = 0;
                        string sDadosVendaData = "";
                        string sDadosVendaHora = "";
                        string sDadosOperador = "";
                        int iDadosCST = 0;
                        int key_item = 0;
                        int iNumItem = 0;
                        decimal desfrete = 0;
                        // oDadosDest keeps the cleaned customer data so that the dest group and
                        // the customer lines of infCpl show the same values.
                        clsDadosDest oDadosDest = new clsDadosDest();
                        // The venda table name is built from the store and the month and two-digit
                        // year of dt_doc, in that order: store 7 gives log007venda followed by MM
                        // and yy. caixa is padded to 3 digits and rv to a 6-digit coupon. limit 1
                        // means the loop below runs at most once.
                        csql = "select lv.data,lv.hora from log" + sLoja.PadLeft(3, '0') + "venda" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("MM") + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yy") + " lv ";
                        csql += "where lv.caixa = '" + drDestaque["caixa"].ToString().PadLeft(3, '0') + "' and lv.data = '" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "' and lv.cupom = '" + drDestaque["rv"].ToString().PadLeft(6, '0') + "' limit 1";
                        dtClientes = BaseModel.ExecutaQueryDT(csql);
                        if (dtClientes != null && dtClientes.Rows.Count != 0)
                        {
                            foreach (DataRow drVenda in dtClientes.Rows)
                            {
                                sDadosVendaData = Convert.ToDateTime(drVenda["data"]).ToString("yyyy-MM-dd");
                                // drVenda["hora"] is turned into text before formatting, and a
                                // format pattern does not change a string argument. The hour
                                // therefore keeps its stored text, which goes straight into dhEmi,
                                // dhCont and infCpl.
                                sDadosVendaHora = string.Format("{0:HH:mm:ss}", drVenda["hora"].ToString());
                                executar = true;
                            }
                        }
                        else
                        {
                            // A document without a venda row cannot be rebuilt. cStat 9015 is
                            // returned before any file or scratch table is created for it.
                            objRetorno.cStat = 9015;
                            objRetorno.xMotivo = "Recriar XML - Sem registro na tabela de venda ou com inconsistencia";
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " - " + strErros + " / csql = " + csql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            strErros = objRetorno.xMotivo;
                            if (dtClientes != null)
                            {
                                dtClientes.Dispose();
                            }
                            if (bMSG)
                            {
                                MessageBox.Show(strErros);
                            }
                            executar = false;
                            return false;
                        }
                        if (dtClientes != null)
                        {
                            dtClientes.Dispose();
                        }
                        if (executar)
                        {
                            // This falls back to dt_doc when the venda row gave no date.
                            // sDadosVendaData is passed to HasDelivery and appears in infCpl.
                            if (sDadosVendaData == "")
                            {
                                sDadosVendaData = Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd");
                            }
                            // The offset comes from the machine's local time zone at the
                            // document's date, so a daylight-saving date gets its own offset.
                            // TimeSpan text such as "-03:00:00" is cut to its first six
                            // characters, "-03:00", and appended to dhEmi and dhCont.
                            var timeOffsetStr = TimeZone.CurrentTimeZone.GetUtcOffset(Convert.ToDateTime(string.Format("{0:yyyy-MM-dd}", drDestaque["dt_doc"].ToString()))).ToString();
                            var dhEmiOffset = timeOffsetStr.Substring(0, 6);
                            // cod_sit "00" gives key_item 1, and "09" or any other value gives 9.
                            // key_item becomes tpEmis, decides whether dhCont and xJust are
                            // written, and decides whether the key is rebuilt.
                            switch (drDestaque["cod_sit"].ToString())
                            {
                                case "09":
                                    key_item = 9;
                                    break;
                                case "00":
                                    key_item = 1;
                                    break;
                                default:
                                    key_item = 9;
                                    break;
                            }

                            // chv_nfce starts as the logged key of this row. Because it is a ref
                            // parameter, the caller ends up with the value of the last document.
                            chv_nfce = drDestaque["chv_cfe"].ToString();
                            // When key_item is 9 but the key still has "1" at index 34, the key is
                            // rebuilt. It takes the first 34 characters, a "9" and the next 8
                            // characters (43 in all), then appends a fresh check digit from
                            // Util.Calcula_DV, giving 44. A key shorter than 43 characters makes
                            // Substring throw into the general catch.
                            if (key_item == 9 && chv_nfce.Substring(34, 1) == "1")
                            {
                                chv_nfce = chv_nfce.Substring(0, 34) + "9" + chv_nfce.Substring(35, 8);
                                chv_nfce += Util.Calcula_DV(chv_nfce).ToString();
                                try
                                {
                                    // The rewritten key is stored in both the cydero _arqs table
                                    // and the cfe log, matched on store, caixa, date, number, rv
                                    // and serie. The table suffixes come from sDataInicio, while
                                    // the rows are matched on dt_doc. Any exception from either
                                    // update, including an unparsable sDataInicio, is swallowed,
                                    // and generation continues with the new key.
                                    csql = "update cydero" + Convert.ToDateTime(sDataInicio).ToString("MM") + Convert.ToDateTime(sDataInicio).ToString("yy") + "_arqs ";
                                    csql += "set chaveNFe = '" + chv_nfce + "' where loja = " + sLoja + " and caixa = " + drDestaque["caixa"].ToString() + " and data = '" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "' and num_nfce = " + drDestaque["num_cfe"].ToString() + " and rv = " + drDestaque["rv"].ToString() + " and serie = " + drDestaque["serie"].ToString() + "";
                                    BaseModel.ExecutaQuery(csql, true, true);
                                    // The cfe log name puts the year before the month
                                    // (logNNNcfeYYMM), the reverse of the cydero and venda
                                    // tables. Keep each table's order as it is.
                                    csql = "update log" + sLoja.PadLeft(3, '0') + "cfe" + Convert.ToDateTime(sDataInicio).ToString("yy") + Convert.ToDateTime(sDataInicio).ToString("MM") + " ";
                                    csql += "set chv_cfe = '" + chv_nfce + "' where caixa = '" + drDestaque["caixa"].ToString().PadLeft(3, '0') + "' and dt_doc = '" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "' and num_cfe = '" + drDestaque["num_cfe"].ToString() + "' and rv = '" + drDestaque["rv"].ToString().PadLeft(6, '0') + "' and serie = " + drDestaque["serie"].ToString() + "";
                                    BaseModel.ExecutaQuery(csql, true, true);
                                }
                                catch (Exception)
                                {
                                }
                                // The old key in PathFile is replaced by the new one, so a path
                                // built from the logged key now names the rebuilt key's file.
                                PathFile = PathFile.Replace(drDestaque["chv_cfe"].ToString(), chv_nfce);
                            }
                            // The XML is written first to a .tmp file under sBase, named with a
                            // number from the class's random member. A leftover file with the same
                            // name is deleted before writing.
                            sAuxArq = sBase + @"\xmlrec" + random.Next(1, 500000000) + ".tmp";
                            if (File.Exists(sAuxArq))
                            {
                                // Forcing a collection and waiting for finalizers lets
                                // unreferenced objects that still hold the file release it before
                                // File.Delete. The same pair comes before every later delete of
                                // sAuxArq.
                                GC.Collect();
                                GC.WaitForPendingFinalizers();
                                File.Delete(sAuxArq);
                            }

                            // With a null encoding, XmlTextWriter writes UTF-8 and omits the
                            // encoding attribute. Elements come out in the order of the Write
                            // calls, so moving a call changes the element order of the document.
                            // Each WriteStartElement here is closed by a matching WriteEndElement
                            // further down, and the final closing calls assume exactly this
                            // nesting.
                            XmlTextWriter write = new XmlTextWriter(sAuxArq, null);
                            write.WriteStartDocument();
                            write.WriteStartElement("NFe");
                            write.WriteStartElement("infNFe");
                            write.WriteAttributeString("Id", "NFe" + chv_nfce);
                            write.WriteAttributeString("versao", sVersaoLayout);

                            // HasDelivery is checked once per document. A delivery sale gets
                            // indPres 4, has its surcharge selected as frete in the item query,
                            // writes vFrete on each item, and fills transporta with the store's
                            // own data.
                            bDelivery = HasDelivery(drDestaque, sDadosVendaData);
                            write.WriteStartElement("ide");
                            write.WriteElementString("cUF", emp.UF_IBGE.ToString());
                            // cNF is rv padded to 8 digits. sRV is then replaced by the unpadded
                            // rv, which the log lines and the RV in infCpl use from here on.
                            write.WriteElementString("cNF", drDestaque["rv"].ToString().PadLeft(8, '0'));
                            sRV = drDestaque["rv"].ToString();
                            write.WriteElementString("natOp", "VENDA");
                            // indPag belongs to ide only in layout 3.10. In 4.00 it is written
                            // inside each detPag, read from the finalizadoras table.
                            if (sVersaoLayout == "3.10")
                            {
                                write.WriteElementString("indPag", "0");
                            }
                            write.WriteElementString("mod", "65");
                            write.WriteElementString("serie", drDestaque["serie"].ToString());
                            write.WriteElementString("nNF", drDestaque["num_cfe"].ToString());
                            // dhEmi joins the dt_doc date, "T", the stored hour text and the
                            // offset, giving for example the date followed by T14:05:09-03:00.
                            write.WriteElementString("dhEmi", Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "T" + sDadosVendaHora + dhEmiOffset);
                            write.WriteElementString("tpNF", "1");
                            write.WriteElementString("idDest", "1");
                            write.WriteElementString("cMunFG", emp.CidadeIBGE.ToString());
                            write.WriteElementString("tpImp", "4");
                            write.WriteElementString("tpEmis", string.Format("{0}", key_item));
                            // cDV is the last character of chv_nfce, read after any rebuild above,
                            // so a rebuilt key gives its new check digit. The else branch is
                            // reached only when the logged key itself was empty.
                            if (chv_nfce != "")
                            {
                                write.WriteElementString("cDV", Util.Right(chv_nfce, 1));
                            }
                            else
                            {
                                write.WriteElementString("cDV", Util.Right(drDestaque["chv_cfe"].ToString(), 1));
                            }

                            // iTPAmb is written as tpAmb. The value 2 also replaces the customer's
                            // xNome and the xProd of item 1 with fixed homologation texts.
                            write.WriteElementString("tpAmb", string.Format("{0}", iTPAmb));
                            write.WriteElementString("finNFe", "1");
                            write.WriteElementString("indFinal", "1");
                            if (bDelivery == true)
                            {
                                write.WriteElementString("indPres", "4");
                            }
                            else
                            {
                                write.WriteElementString("indPres", "1");
                            }

                            write.WriteElementString("procEmi", "0");

                            // verProc gets the PDV_NFCE_TIPO_CPROD value as a suffix when that
                            // parameter is set, so "0" gives "11.0.0_0".
                            if (sTipoCProdPDV != "")
                            {
                                write.WriteElementString("verProc", "11.0.0_" + sTipoCProdPDV);
                            }
                            else
                            {
                                write.WriteElementString("verProc", "11.0.0");
                            }
                            
                            // Only documents with key_item 9 carry dhCont, equal to dhEmi, and the
                            // fixed xJust text. Those with key_item 1 write neither element.
                            if (key_item == 9)
                            {
                                write.WriteElementString("dhCont", Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "T" + sDadosVendaHora + dhEmiOffset);
                                write.WriteElementString("xJust", "falta de conexao com os servicos da sefaz");
                            }
                            write.WriteEndElement();
                            //dados do emit
                            write.WriteStartElement("emit");
                            // emit is filled from the Empresa record. An empty address, number,
                            // district or city gets a fixed placeholder text, so these elements
                            // are never written empty.
                            write.WriteElementString("CNPJ", emp.CNPJ.ToString());
                            write.WriteElementString("xNome", emp.emp_razao.ToString());
                            write.WriteElementString("xFant", emp.emp_fantasia.ToString());
                            write.WriteStartElement("enderEmit");
                            if (emp.emp_endereco.ToString() != "")
                            {
                                write.WriteElementString("xLgr", emp.emp_endereco.ToString());
                            }
                            else
                            {
                                write.WriteElementString("xLgr", "ENDERECO NAO INFORMADO");
                            }
                            if (emp.emp_numero.ToString() != "")
                            {
                                write.WriteElementString("nro", emp.emp_numero.ToString());
                            }
                            else
                            {
                                write.WriteElementString("nro", "NUMERO NAO INFORMADO");
                            }
                            if (emp.emp_bairro.ToString() != "")
                            {
                                write.WriteElementString("xBairro", emp.emp_bairro.ToString());
                            }
                            else
                            {
                                write.WriteElementString("xBairro", "BAIRRO NAO INFORMADO");
                            }
                            if (Convert.ToDouble(emp.CidadeIBGE) == 0)
                            {
                                write.WriteElementString("cMun", DBHelper.LerNome("cidades", "cidade = '" + emp.CidadeIBGE.ToString() + "'", "ibge", "C").ToString().Trim());
                            }
                            else
                            {
                                write.WriteElementString("cMun", emp.CidadeIBGE.ToString());
                            }
                            if (emp.emp_cidade.ToString() != "")
                            {
                                write.WriteElementString("xMun", emp.emp_cidade.ToString());
                            }
                            else
                            {
                                write.WriteElementString("xMun", "CIDADE NAO INFORMADA");
                            }

                            write.WriteElementString("UF", emp.UF.ToString());
                            write.WriteElementString("CEP", emp.emp_cep.ToString());
                            write.WriteEndElement();
                            write.WriteElementString("IE", emp.IE.ToString());
                            // CRT takes emp_regime. The same value later decides, for every item,
                            // whether CST codes (regime 2 or 3) or CSOSN codes are used.
                            write.WriteElementString("CRT", emp.emp_regime.ToString());
                            write.WriteEndElement();
                            //dados do destinatario
                            if (!string.IsNullOrEmpty(drDestaque["cnpj_cpf"].ToString()) && (drDestaque["cnpj_cpf"].ToString()) != "0")
                            {
                                // An 11-character document is looked up in cg1_cpf and any other
                                // length in cg1_cgc. The value is concatenated into the SQL
                                // without quotes.
                                if((drDestaque["cnpj_cpf"].ToString()).Length == 11)
                                {
                                    csql = "select cg1_cpf,cg1_nome,cg1_end, cg1_compl, cg1_bairro, cg1_cidade, cg1_cep, cg1_uf, cg1_numero, cg1_email, cg1_obsnfs, cg1_ibge, cg1_fone, cg1_celular, cg1_pais, tab_desc as pais from cg1 left join st_pais on cg1.cg1_pais = st_pais.tab_cod where cg1_cpf = " + drDestaque["cnpj_cpf"].ToString();
                                }
                                else
                                {
                                    csql = "select cg1_cgc,cg1_nome,cg1_end, cg1_compl, cg1_bairro, cg1_cidade, cg1_cep, cg1_uf, cg1_numero, cg1_email, cg1_obsnfs, cg1_ibge, cg1_fone, cg1_celular, cg1_pais, tab_desc as pais from cg1 left join st_pais on cg1.cg1_pais = st_pais.tab_cod where cg1_cgc = " + drDestaque["cnpj_cpf"].ToString();
                                }
                                dtClientes = BaseModel.ExecutaQueryDT(csql);
                                if (dtClientes != null && dtClientes.Rows.Count != 0)
                                {
                                    // When several cg1 rows match, the last row read becomes
                                    // drLogCliente.
                                    foreach (DataRow drCliente in dtClientes.Rows)
                                    {
                                        drLogCliente = drCliente;
                                    }
                                    oDadosDest.sCPFCNPJ = drDestaque["cnpj_cpf"].ToString();
                                    // Each customer text is trimmed and stripped of accents. A
                                    // name, street, district or country shorter than 2 characters,
                                    // or an empty complement or number, gets a fixed placeholder.
                                    // A too-short city is replaced by the store's city.
                                    oDadosDest.sNomeRazao = Util.RemoverAcentos(drLogCliente["cg1_nome"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sNomeRazao) || oDadosDest.sNomeRazao.Length < 2)
                                    {
                                        oDadosDest.sNomeRazao = "NOME NAO INFORMADO";
                                    }
                                    oDadosDest.sLogradouro = Util.RemoverAcentos(drLogCliente["cg1_end"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sLogradouro) || oDadosDest.sLogradouro.Length < 2)
                                    {
                                        oDadosDest.sLogradouro = "ENDERECO NAO INFORMADO";
                                    }
                                    oDadosDest.sComplemento = Util.RemoverAcentos(drLogCliente["cg1_compl"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sComplemento))
                                    {
                                        oDadosDest.sComplemento = "COMPLEMENTO NAO INFORMADO";
                                    }
                                    oDadosDest.sBairro = Util.RemoverAcentos(drLogCliente["cg1_bairro"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sBairro) || oDadosDest.sBairro.Length < 2)
                                    {
                                        oDadosDest.sBairro = "BAIRRO NAO INFORMADO";
                                    }
                                    // A non-numeric or zero cg1_ibge causes a lookup of the
                                    // customer's city name in cidades, with single quotes doubled
                                    // for the SQL. If neither source parses, TryParse leaves
                                    // dCodMunIBGE at 0, and the store's code is used when dest is
                                    // written.
                                    if (!Util.IsNumeric(drLogCliente["cg1_ibge"].ToString()) || Convert.ToDouble(drLogCliente["cg1_ibge"]) == 0)
                                    {
                                        double.TryParse(DBHelper.LerNome("cidades", "cidade = '" + drLogCliente["cg1_cidade"].ToString().Replace("'", "''") + "'", "ibge", "C").ToString().Trim(), out oDadosDest.dCodMunIBGE);
                                    }
                                    else
                                    {
                                        double.TryParse(drLogCliente["cg1_ibge"].ToString(), out oDadosDest.dCodMunIBGE);
                                    }
                                    oDadosDest.sNomeMunic = Util.RemoverAcentos(drLogCliente["cg1_cidade"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sNomeMunic) || oDadosDest.sNomeMunic.Length < 2)
                                    {
                                        oDadosDest.sNomeMunic = emp.emp_cidade;
                                    }
                                    oDadosDest.sSiglaUF = drLogCliente["cg1_uf"].ToString().Trim();
                                    var sCEP = drLogCliente["cg1_cep"].ToString().Trim();
                                    // Util.ValidaCEP takes sCEP by reference, and the possibly
                                    // changed value is kept only when it validates. Otherwise the
                                    // CEP is blank and the CEP element is skipped below.
                                    if (Util.ValidaCEP(ref sCEP))
                                    {
                                        oDadosDest.sCEP = sCEP;
                                    }
                                    else
                                    {
                                        oDadosDest.sCEP = "";
                                    }
                                    oDadosDest.sCodPaisIBGE = drLogCliente["cg1_pais"].ToString().Trim();
                                    oDadosDest.sNomePais = Util.RemoverAcentos(drLogCliente["pais"].ToString().Trim());
                                    if (string.IsNullOrEmpty(oDadosDest.sNomePais) || oDadosDest.sNomePais.Length < 2)
                                    {
                                        oDadosDest.sNomePais = "PAIS NAO INFORMADO";
                                    }
                                    // Spaces are removed, and a phone or mobile number shorter
                                    // than 6 characters is cleared, so the fone choice below moves
                                    // on to the next source.
                                    oDadosDest.sTelefone = Util.RemoverAcentos(drLogCliente["cg1_fone"].ToString().Trim().Replace(" ", ""));
                                    if (oDadosDest.sTelefone.Length < 6)
                                    {
                                        oDadosDest.sTelefone = "";
                                    }
                                    oDadosDest.sCelular = Util.RemoverAcentos(drLogCliente["cg1_celular"].ToString().Trim().Replace(" ", ""));
                                    if (oDadosDest.sCelular.Length < 6)
                                    {
                                        oDadosDest.sCelular = "";
                                    }
                                    oDadosDest.sObservacao = Util.RemoverAcentos(drLogCliente["cg1_obsnfs"].ToString().Trim());
                                    // Spaces are removed from the number, and an empty result gets
                                    // the placeholder, so nro is never empty.
                                    oDadosDest.sNumero = drLogCliente["cg1_numero"].ToString().Trim().Replace(" ", "");
                                    if (string.IsNullOrEmpty(oDadosDest.sNumero))
                                    {
                                        oDadosDest.sNumero = "NUMERO NAO INFORMADO";
                                    }
                                    oDadosDest.sEmail = Util.RemoverAcentos(drLogCliente["cg1_email"].ToString().Trim().Replace(" ", ""));

                                    write.WriteStartElement("dest");
                                    // The identifier type is decided after Util.RemoverLetras.
                                    // Eleven characters are written as CPF; any other length is
                                    // written as CNPJ, left-padded with zeros to 14.
                                    if (Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()).Length == 11)
                                    {
                                        write.WriteElementString("CPF", Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()));
                                    }
                                    else
                                    {
                                        write.WriteElementString("CNPJ", Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()).PadLeft(14, '0'));
                                    }
                                    // In tpAmb 2 the customer's name is replaced by the
                                    // homologation text. Otherwise the name is cut to 60
                                    // characters.
                                    if (iTPAmb == 2)
                                    {
                                        write.WriteElementString("xNome", "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL");
                                    }
                                    else
                                    {
                                        write.WriteElementString("xNome", Util.RemoverAcentos(Util.Left(oDadosDest.sNomeRazao.Trim(), 60)));
                                    }
                                    write.WriteStartElement("enderDest");
                                    write.WriteElementString("xLgr", Util.Left(oDadosDest.sLogradouro, 60));
                                    write.WriteElementString("nro", Util.Left(oDadosDest.sNumero, 60));
                                    // An empty complement was already replaced by a placeholder,
                                    // so xCpl is written for every customer found in cg1.
                                    if (Util.Left(oDadosDest.sComplemento,60) != "")
                                    {
                                        write.WriteElementString("xCpl", Util.Left(oDadosDest.sComplemento, 60));
                                    }
                                    write.WriteElementString("xBairro", Util.Left(oDadosDest.sBairro, 60));
                                    // A municipal code still at 0 falls back to the store's code.
                                    // cMun is the double's text cut to 7 characters, so 1234567 is
                                    // written as "1234567".
                                    if (oDadosDest.dCodMunIBGE == 0)
                                    {
                                        double.TryParse(emp.CidadeIBGE, out oDadosDest.dCodMunIBGE);
                                    }
                                    write.WriteElementString("cMun", Util.Left(oDadosDest.dCodMunIBGE.ToString(), 7));
                                    if (oDadosDest.sNomeMunic.Length < 2)
                                    {
                                        oDadosDest.sNomeMunic = emp.emp_cidade;
                                    }
                                    write.WriteElementString("xMun", Util.Left(oDadosDest.sNomeMunic, 60));
                                    write.WriteElementString("UF", Util.Left(oDadosDest.sSiglaUF, 2));
                                    // CEP is written only when the validated value has at least 8
                                    // characters, and only its first 8.
                                    if (!string.IsNullOrEmpty(oDadosDest.sCEP) && oDadosDest.sCEP.Length >= 8)
                                    {
                                        write.WriteElementString("CEP", Util.Left(oDadosDest.sCEP, 8));
                                    }
                                    write.WriteElementString("cPais", Util.Left(oDadosDest.sCodPaisIBGE, 4));
                                    write.WriteElementString("xPais", Util.Left(oDadosDest.sNomePais, 60));

                                    // fone uses the landline first, then the mobile, and otherwise
                                    // the fixed "999999", so the element is always present for a
                                    // customer found in cg1.
                                    if (oDadosDest.sTelefone != "")
                                    {
                                        write.WriteElementString("fone", Util.Left(oDadosDest.sTelefone, 14));

                                    }
                                    else if (oDadosDest.sCelular != "")
                                    {
                                        write.WriteElementString("fone", Util.Left(oDadosDest.sCelular, 14));
                                    }
                                    else
                                    {
                                        write.WriteElementString("fone", "999999");
                                    }
                                    write.WriteEndElement();
                                    // indIEDest is written as 9 in both dest branches. email is
                                    // added only when the cleaned address is not empty.
                                    write.WriteElementString("indIEDest", "9");
                                    if (oDadosDest.sEmail != "")
                                    {
                                        write.WriteElementString("email", Util.Left(oDadosDest.sEmail, 60));
                                    }

                                    write.WriteEndElement();
                                }
                                else
                                {
                                    // The customer is not in cg1, so dest carries only the
                                    // identifier and indIEDest, and oDadosDest is left as
                                    // constructed for the infCpl step.
                                    write.WriteStartElement("dest");
                                    if (Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()).Length == 11)
                                    {
                                        write.WriteElementString("CPF", Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()));
                                    }
                                    else
                                    {
                                        write.WriteElementString("CNPJ", Util.RemoverLetras(drDestaque["cnpj_cpf"].ToString()).PadLeft(14, '0'));
                                    }
                                    write.WriteElementString("indIEDest", "9");
                                    write.WriteEndElement();
                                }
                                dtClientes.Dispose();
                            }
                            // When a logatacarejo table exists, the item query joins it and adds
                            // qtde, valor_item and totalatacad. These replace quantity, unit price
                            // and total for the items it matches.
                            bAtacarejo = BaseModel.TabelaExiste("logatacarejo");
                            // Each document gets a scratch table with a random suffix. It is
                            // dropped first in case the name exists, and dropped again on the
                            // failure paths and after the loop under the name it holds at that
                            // moment.
                            sTabelaDados = "apuraitenstmp" + random.Next(1, 500000000);
                            csql = "drop table if exists " + sTabelaDados;
                            BaseModel.ExecutaQuery(csql);

                            // For a delivery sale, lv.acrescimo is selected as frete and acrescimo
                            // is 0, so the surcharge is reported as vFrete. Otherwise it stays as
                            // acrescimo, reported as vOutro, and frete is 0. Both columns always
                            // exist, which the vProd, ICMS and PIS/COFINS calculations rely on.
                            string sFreteNoItem;
                            if (bDelivery)
                            {
                                sFreteNoItem = " 0 as acrescimo, lv.acrescimo as frete ";
                            }
                            else
                            {
                                sFreteNoItem ="lv.acrescimo as acrescimo, 0 as frete ";
                            }

                            // The scratch table holds one row per lv.item of the coupon, with
                            // product, tax, ANP and PIS/COFINS data joined in. The inner joins to
                            // es1 (for this store) and es1p drop items whose product has no row
                            // there. Items with a tipo 2 logcancel entry for the same coupon,
                            // date, caixa and store are left out. Grouping by lv.item keeps one
                            // row per item number.
                            csql = "create table " + sTabelaDados + " (select lv.data, lv.cupom, lv.item, lv.codprod, lv.codbusca, lv.quant, lv.prunit, lv.desconto, "+ sFreteNoItem +", lv.total,";
                            csql += "lv.totdesc, es1.es1_st, es1.es1_producao, es1.es1_ncm, es1.es1_tribtot, es1.es1_tribestadual, es1.es1_tribmunicipal, es1.es1_cest, lv.tributo, lv.es1_piscofins, pc.tab_valor, pc.tab_cofins, lv.es1_cstpis, es1.es1_um, es1.es1_origem, icms.codpdv, icms.valor as valor, es1.es1_acrescimo_pdv, lv.operador, es1a.es1_qtvenda, es1a.es1_descembalagem, es1.es1_beneficio,";
                            csql += "anp.codigo as anp_cod, anp.descricao as anp_descricao, es1.es1_combustivel, es1.es1_vpart, es1p.anp_mixgn";

                            if (bAtacarejo)
                            {
                                csql += ", la.qtde, la.valor_item, la.total as totalatacad";
                            }
                            csql += " from log" + sLoja.PadLeft(3, '0') + "venda" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("MM") + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yy") + " lv ";
                            if (bAtacarejo)
                            {

                                csql += "left join logatacarejo la on lv.cupom = la.cupom and lv.data = la.data and lv.caixa = la.caixa and cast(lv.item AS SIGNED) = la.item and la.empresa = " + Convert.ToInt32(sLoja) + " ";
                            }
                            csql += "inner join es1 on es1.es1_cod = lv.codprod  and es1.es1_empresa = " + Convert.ToInt32(sLoja) + " ";
                            csql += "inner join es1p on es1.es1_cod = es1p.es1_cod ";
                            csql += "left join es1a on lv.codbusca = es1a.es1_codbarra ";
                            csql += "left join icms on lv.tributo = icms.codpdv ";
                            csql += "left join st_piscofins pc on lv.es1_piscofins = pc.tab_cod ";
                            csql += "left join st_anp anpcad on es1p.cod_anp = anpcad.tab_cod left join st_anp_nfe anp on anpcad.tab_desc = anp.codigo ";
                            csql += "where lv.caixa = '" + drDestaque["caixa"].ToString().PadLeft(3, '0') + "' and lv.data = '" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "' and lv.cupom = '" + drDestaque["rv"].ToString().PadLeft(6, '0') + "'";
                            csql += " and lv.item not in(select item from logcancel lc where lc.cupom = lv.cupom ";
                            csql += "and lc.data = lv.data and lc.caixa = lv.caixa and lc.tipo=2 and lc.empresa = " + Convert.ToInt32(sLoja) + ") group by lv.item order by lv.item asc)";
                            BaseModel.ExecutaQuery(csql);
                            // A fixed 2-second pause separates creating the scratch table from
                            // reading it back. Every document waits this long.
                            Thread.Sleep(2000);
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " inserindo registro de produtos csql = " + csql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            csql = "select * from " + sTabelaDados;
                            dtItens = BaseModel.ExecutaQueryDT(csql);
                            // An empty or null item list gives cStat 9015, like a missing sale.
                            // The writer, the tables and the temporary file are released before
                            // returning.
                            if (dtItens != null && dtItens.Rows.Count != 0)
                            {
                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " quantidade de itens: " + dtItens.Rows.Count, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                                foreach (DataRow drVendaItem in dtItens.Rows)
                                {
                                    // iDadosCST and the two rates are reset for each item, so a
                                    // rate found for one item does not reach the next.
                                    iDadosCST = 0;
                                    decimal dAliqICMSExpCorpoFixo = 0;
                                    decimal dAliqReduzida = 0;

                                    // These fallbacks apply only when the venda lookup left them
                                    // empty. The operator name is read once per document, from the
                                    // first item's operador, and appears as OPR in infCpl.
                                    if (sDadosVendaData == "")
                                    {
                                        sDadosVendaData = Convert.ToDateTime(drVendaItem["data"]).ToString("yyyy-MM-dd");
                                    }
                                    if (sDadosVendaHora == "")
                                    {
                                        sDadosVendaHora = string.Format("{0:HH:mm:ss}", drVendaItem["hora"].ToString());
                                    }
                                    if (sDadosOperador == "")
                                    {
                                        sDadosOperador = DBHelper.LerNome("operador", "numero = " + drVendaItem["operador"].ToString(), "nome", "C");
                                    }
                                    write.WriteStartElement("det");
                                    // nItem counts the written items from 1 and ignores lv.item,
                                    // so items left out by cancellation leave no gaps.
                                    iNumItem++;
                                    write.WriteAttributeString("nItem", iNumItem.ToString());
                                    write.WriteStartElement("prod");
                                    // sTipoCProdPDV "0" writes the barcode padded to 13 digits.
                                    // Any other value, including empty, writes the internal
                                    // product code.
                                    if (sTipoCProdPDV == "0")
                                    {
                                        write.WriteElementString("cProd", drVendaItem["codbusca"].ToString().PadLeft(13, '0'));
                                    }
                                    else
                                    {
                                        write.WriteElementString("cProd", drVendaItem["codprod"].ToString());
                                    }

                                    switch (sVersaoLayout)
                                    {
                                        // In 3.10 the padded barcode is written when
                                        // Util.CalculaEAN accepts it; otherwise cEAN is written
                                        // empty.
                                        case "3.10":
                                            if (Util.CalculaEAN(drVendaItem["codbusca"].ToString().PadLeft(13, '0')) == true)
                                            {
                                                write.WriteElementString("cEAN", drVendaItem["codbusca"].ToString().PadLeft(13, '0'));
                                            }
                                            else
                                            {
                                                write.WriteElementString("cEAN", "");
                                            }
                                            break;

                                        // In 4.00 the barcode is written only when es1a flags it
                                        // with gtin "1", CalculaEAN accepts it, and either the
                                        // origin is not "0" or the code, read as a number without
                                        // leading zeros, starts with 789, 790, 1 or 2. Otherwise
                                        // "SEM GTIN" is written. For example, "0012345678905"
                                        // reads as 12345678905 and passes through its leading 1.
                                        // sDadosNomeCFOP only holds the gtin flag here.
                                        case "4.00":
                                            sDadosNomeCFOP = DBHelper.LerNome("es1a", "es1_codbarra = '" + drVendaItem["codbusca"].ToString().PadLeft(13, '0') + "' and es1_cod = " + drVendaItem["codprod"].ToString() + "", "gtin", "N");
                                            if (sDadosNomeCFOP == "1" && Util.CalculaEAN(drVendaItem["codbusca"].ToString().PadLeft(13, '0')))
                                            {
                                                if (drVendaItem["es1_origem"].ToString() != "0" || (drVendaItem["es1_origem"].ToString() == "0" && (Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 3) == "789" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 3) == "790" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 1) == "1" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 1) == "2")))
                                                {
                                                    write.WriteElementString("cEAN", drVendaItem["codbusca"].ToString().PadLeft(13, '0'));
                                                }
                                                else
                                                {
                                                    write.WriteElementString("cEAN", "SEM GTIN");
                                                }
                                            }
                                            else
                                            {
                                                write.WriteElementString("cEAN", "SEM GTIN");
                                            }
                                            break;
                                    }
                                    // sDadosNomeCFOP is cleared before it is used for the
                                    // description, so the utilizaStatusDev test below starts from
                                    // empty.
                                    sDadosNomeCFOP = "";
                                    // The homologation text replaces xProd only for the row whose
                                    // lv.item is 1. If that item was cancelled, no item carries
                                    // the text.
                                    if (iTPAmb == 2 && Convert.ToInt32(drVendaItem["item"].ToString()) == 1)
                                    {
                                        write.WriteElementString("xProd", "NOTA FISCAL EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL");
                                    }
                                    else
                                    {
                                        // With utilizaStatusDev on, a package quantity above 1 and
                                        // a packaging description present, es1a's description is
                                        // used. Otherwise, or when that step gave nothing,
                                        // es1p.es1_compl is looked up by the padded barcode and
                                        // then by product code.
                                        if ((utilizaStatusDev) && drVendaItem["es1_qtvenda"] != DBNull.Value && Convert.ToDouble(drVendaItem["es1_qtvenda"]) > 1 && drVendaItem["es1_descembalagem"] != DBNull.Value)
                                        {
                                            sDadosNomeCFOP = drVendaItem["es1_descembalagem"].ToString();
                                        }
                                        if (!utilizaStatusDev || (utilizaStatusDev && sDadosNomeCFOP == ""))
                                        {
                                            sDadosNomeCFOP = DBHelper.LerNome("es1p", "es1_codbarra = '" + drVendaItem["codbusca"].ToString().PadLeft(13, '0') + "'", "es1_compl", "C");
                                            if (sDadosNomeCFOP == "")
                                            {
                                                sDadosNomeCFOP = DBHelper.LerNome("es1p", "es1_cod = " + drVendaItem["codprod"].ToString(), "es1_compl", "C");
                                            }
                                        }
                                        // The description is cut to 24 or 38 characters according
                                        // to iTamanhoDescricao. Accents are removed after the cut,
                                        // and the text is trimmed when written.
                                        if (iTamanhoDescricao == 0)
                                        {
                                            sDadosNomeCFOP = Util.Left(sDadosNomeCFOP, 24);
                                        }
                                        else
                                        {
                                            sDadosNomeCFOP = Util.Left(sDadosNomeCFOP, 38);
                                        }
                                        // A 200 ms pause per item means a 50-item sale spends 10
                                        // seconds here.
                                        Thread.Sleep(200);
                                        sDadosNomeCFOP = Util.RemoverAcentos(sDadosNomeCFOP, false, false, null);
                                        write.WriteElementString("xProd", sDadosNomeCFOP.Trim());
                                    }
                                    // NCM passes through Util.RemoveTelefone and is left-padded
                                    // with zeros to 8 characters, so "2202100" becomes "02202100".
                                    write.WriteElementString("NCM", Util.RemoveTelefone(drVendaItem["es1_ncm"].ToString()).PadLeft(8, '0'));
                                    // CEST is written only for codpdv "F" items whose cleaned code
                                    // is numeric and above zero, padded to 7 digits.
                                    if (drVendaItem["codpdv"].ToString() == "F" && drVendaItem["es1_cest"].ToString() != "")
                                    {
                                        string sCEST = Util.RemoveTelefone(drVendaItem["es1_cest"].ToString().Trim());
                                        if (Util.IsNumeric(sCEST) && Convert.ToInt64(sCEST) > 0)
                                        {
                                            write.WriteElementString("CEST", sCEST.PadLeft(7, '0'));
                                        }
                                    }

                                    // BackCFOP gets the production flag, the upper-cased PDV tax
                                    // code, the fuel flag and the ANP code. A missing anp_cod is
                                    // DBNull, whose text is "", so both null tests give "". The
                                    // result is written as CFOP after the CST and cBenef steps.
                                    sDadosCPROD = BackCFOP(CFOP, Convert.ToInt32(drVendaItem["es1_producao"]), drVendaItem["codpdv"].ToString().ToUpper(), Convert.ToInt32(drVendaItem["es1_combustivel"]), drVendaItem["anp_cod"] == null ? "" : drVendaItem["anp_cod"].ToString());
                                    if (emp.emp_regime == 3 || emp.emp_regime == 2)
                                    {
                                        if (drVendaItem["codpdv"].ToString() == "F")
                                        {
                                            iDadosCST = 60;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "I")
                                        {
                                            iDadosCST = 40;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "N")
                                        {
                                            iDadosCST = 41;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "OU")
                                        {
                                            if (Convert.ToDecimal(drVendaItem["valor"]) == 0)
                                            {
                                                iDadosCST = 40;
                                            }
                                            else if (Convert.ToDecimal(drVendaItem["valor"]) > 0)
                                            {
                                                iDadosCST = 00;
                                            }
                                        }
                                        else if (drVendaItem["codpdv"].ToString() != "F" && drVendaItem["codpdv"].ToString() != "I" && drVendaItem["codpdv"].ToString() != "N" && drVendaItem["codpdv"].ToString() != "OU" && Convert.ToDecimal(drVendaItem["valor"]) > 0)
                                        {
                                            iDadosCST = CSTRegimeEspecial(emp.UF, drVendaItem["es1_st"], 0);
                                        }
                                        else if (drVendaItem["codpdv"].ToString() != "F" && drVendaItem["codpdv"].ToString() != "I" && drVendaItem["codpdv"].ToString() != "N" && drVendaItem["codpdv"].ToString() != "OU" && Convert.ToDecimal(drVendaItem["valor"]) == 0)
                                        {
                                            iDadosCST = 40;
                                        }
                                        else if (drVendaItem["codpdv"].ToString().Substring(0, 1) == "T")
                                        {
                                            iDadosCST = 00;
                                        }
                                        else if (Convert.ToDecimal(drVendaItem["valor"]) > 0)
                                        {
                                            iDadosCST = 00;
                                        }
                                        else
                                        {
                                            iDadosCST = 40;
                                        }
                                        // The reduction override runs after the mapping. With
                                        // EXP_ALIQUOTA_REDUCAO_ICMS "1", es1_st "020" and a
                                        // non-zero reduced rate from RetornarAliquotaReducao, the
                                        // item becomes CST 20 whatever it was before.
                                        // dAliqICMSExpCorpoFixo, when filled, replaces the item's
                                        // rate in ICMS20.
                                        if (DBHelper.LerParametro("EXP_ALIQUOTA_REDUCAO_ICMS") == "1" && drVendaItem["es1_st"].ToString() == "020")
                                        {
                                            RetornarAliquotaReducao(Convert.ToDouble(drVendaItem["codprod"]), Convert.ToInt32(emp.Emp_Codigo), ref dAliqICMSExpCorpoFixo, ref dAliqReduzida);
                                            if (dAliqReduzida != 0)
                                            {
                                                iDadosCST = 20;
                                            }
                                        }
                                        // cBenef is written inside prod, before CFOP. That needs
                                        // the parameter to convert to a non-zero integer and
                                        // es1_beneficio to be non-empty and non-numeric. A numeric
                                        // code writes nothing and turns bBeneficioFiscal off. A
                                        // non-integer parameter makes Convert.ToInt32 throw into
                                        // the general catch.
                                        if (Convert.ToBoolean(Convert.ToInt32(DBHelper.LerParametro("NF_e_NFCe_BENEFICO_FISCAL"))) && drVendaItem["es1_beneficio"].ToString() != "")
                                        {
                                            if (!Util.IsNumeric(drVendaItem["es1_beneficio"].ToString()))
                                            {
                                                write.WriteElementString("cBenef", Util.RemoveTelefone(drVendaItem["es1_beneficio"].ToString()));
                                                bBeneficioFiscal = true;
                                            }
                                            else
                                            {
                                                bBeneficioFiscal = false;
                                            }
                                        }
                                        else
                                        {
                                            bBeneficioFiscal = false;
                                        }
                                    }
                                    else
                                    {
                                        if (drVendaItem["codpdv"].ToString() == "F")
                                        {
                                            iDadosCST = 500;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "I")
                                        {
                                            iDadosCST = 300;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "N")
                                        {
                                            iDadosCST = 300;
                                        }
                                        else if (drVendaItem["codpdv"].ToString() == "OU")
                                        {
                                            if (Convert.ToDecimal(drVendaItem["valor"]) == 0)
                                            {
                                                iDadosCST = 300;
                                            }
                                            else
                                            {
                                                iDadosCST = 102;
                                            }
                                        }
                                        else if (drVendaItem["codpdv"].ToString() != "F" && drVendaItem["codpdv"].ToString() != "I" && drVendaItem["codpdv"].ToString() != "N" && drVendaItem["codpdv"].ToString() != "OU" && Convert.ToDecimal(drVendaItem["valor"]) == 0)
                                        {
                                            iDadosCST = 300;
                                        }
                                        else if (drVendaItem["codpdv"].ToString().Substring(0, 1) == "T")
                                        {
                                            iDadosCST = 102;
                                        }
                                        else if (Convert.ToDecimal(drVendaItem["valor"]) > 0)
                                        {
                                            iDadosCST = 102;
                                        }
                                        else
                                        {
                                            iDadosCST = 300;
                                        }
                                    }
                                    write.WriteElementString("CFOP", sDadosCPROD);
                                    // uCom joins the first character in upper case and the last in
                                    // lower case, so "UN" gives "Un" and "KG" gives "Kg". uTrib
                                    // below keeps the whole unit in upper case. An empty es1_um
                                    // makes Substring throw.
                                    write.WriteElementString("uCom", drVendaItem["es1_um"].ToString().Substring(0, 1).ToUpper() + Util.Right(drVendaItem["es1_um"].ToString(), 1).ToLower());
                                    decimal dAuxQtdComercial;
                                    decimal dAuxValUnitComercial;
                                    decimal dAuxTotal;
                                    // For a matched atacarejo row, quantity (4 places), unit price
                                    // (3) and total (2) come from logatacarejo. That total is
                                    // taken whole, without the acrescimo and frete deduction of
                                    // the regular path.
                                    if (bAtacarejo && drVendaItem["totalatacad"] != DBNull.Value && drVendaItem["totalatacad"] != null)
                                    {
                                        dAuxQtdComercial = Util.Moeda(Convert.ToDecimal(drVendaItem["qtde"]), 4);
                                        dAuxValUnitComercial = Util.Moeda(Convert.ToDecimal(drVendaItem["valor_item"]), 3);
                                        dAuxTotal = Util.Moeda(Util.FormatABNT(drVendaItem["totalatacad"].ToString()), 2);
                                    }
                                    else
                                    {
                                        dAuxQtdComercial = Util.Moeda(Convert.ToDecimal(drVendaItem["quant"]), 4);
                                        dAuxValUnitComercial = Util.Moeda(Convert.ToDecimal(drVendaItem["prunit"]), 3);
                                        // vProd is the stored total less acrescimo and frete,
                                        // because they are written separately as vOutro and
                                        // vFrete: 10.50 - 0.50 = 10.00.
                                        dAuxTotal = Util.Moeda(Util.FormatABNT((Convert.ToDecimal(drVendaItem["total"]) - Convert.ToDecimal(drVendaItem["acrescimo"]) - Convert.ToDecimal(drVendaItem["frete"])).ToString()), 2);
                                    }
                                    write.WriteElementString("qCom", DBHelper.gvgpt(dAuxQtdComercial.ToString()));
                                    write.WriteElementString("vUnCom", DBHelper.gvgpt(dAuxValUnitComercial.ToString()));
                                    write.WriteElementString("vProd", DBHelper.gvgpt(dAuxTotal.ToString()));
                                    // desvalor keeps this item's vProd for the ICMS base and for
                                    // Valor_Beneficio, and destot sums vProd for the document
                                    // total.
                                    desvalor = dAuxTotal;
                                    destot += desvalor;

                                    switch (sVersaoLayout)
                                    {
                                        case "3.10":
                                            write.WriteElementString("cEANTrib", "");
                                            break;
                                        case "4.00":
                                            // The 4.00 cEANTrib repeats the cEAN test on the same
                                            // es1a flag, origin and prefix, so both elements
                                            // always carry the same code or "SEM GTIN".
                                            sDadosNomeCFOP = DBHelper.LerNome("es1a", "es1_codbarra = '" + drVendaItem["codbusca"].ToString().PadLeft(13, '0') + "' and es1_cod = " + drVendaItem["codprod"].ToString() + "", "gtin", "N");
                                            if (sDadosNomeCFOP == "1" && Util.CalculaEAN(drVendaItem["codbusca"].ToString().PadLeft(13, '0')))
                                            {
                                                if (drVendaItem["es1_origem"].ToString() != "0" || (drVendaItem["es1_origem"].ToString() == "0" && (Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 3) == "789" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 3) == "790" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 1) == "1" || Util.Left(Convert.ToDouble(drVendaItem["codbusca"]).ToString(), 1) == "2")))
                                                {
                                                    write.WriteElementString("cEANTrib", drVendaItem["codbusca"].ToString().PadLeft(13, '0'));
                                                }
                                                else
                                                {
                                                    write.WriteElementString("cEANTrib", "SEM GTIN");
                                                }
                                            }
                                            else
                                            {
                                                write.WriteElementString("cEANTrib", "SEM GTIN");
                                            }
                                            break;
                                    }
                                    write.WriteElementString("uTrib", drVendaItem["es1_um"].ToString().ToUpper());
                                    // qTrib and vUnTrib repeat the commercial quantity and unit
                                    // price, rounded again to 4 and 3 places, so the taxable unit
                                    // only differs in its upper-case text.
                                    write.WriteElementString("qTrib", DBHelper.gvgpt(Util.Moeda(dAuxQtdComercial, 4).ToString()));
                                    write.WriteElementString("vUnTrib", DBHelper.gvgpt(Util.Moeda(dAuxValUnitComercial, 3).ToString()));
                                    // vDesc and vOutro are written only when above zero and are
                                    // summed into desdesc and desacres. vFrete below is written on
                                    // every item of a delivery sale, even as 0.
                                    if (Convert.ToDecimal(drVendaItem["desconto"]) > 0)
                                    {
                                        write.WriteElementString("vDesc", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["desconto"]), 2).ToString()));
                                        desdesc += Convert.ToDecimal(drVendaItem["desconto"]);
                                    }
                                    if (Convert.ToDecimal(drVendaItem["acrescimo"]) > 0)
                                    {
                                        write.WriteElementString("vOutro", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["acrescimo"]), 2).ToString()));
                                        desacres += Convert.ToDecimal(drVendaItem["acrescimo"]);
                                    }

                                    if (bDelivery == true)
                                    {
                                        write.WriteElementString("vFrete", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["frete"]), 2).ToString()));
                                        desfrete += Convert.ToDecimal(drVendaItem["frete"]);
                                    }

                                    write.WriteElementString("indTot", "1");
                                    write.WriteEndElement();
                                    write.WriteStartElement("imposto");
                                    // The approximate taxes use lv.total times each es1 percentage
                                    // over 100, rounded to 2 places, with negatives clamped to 0.
                                    // A total of 10.00 with 4.20 federal and 18.00 state gives
                                    // 0.42 + 1.80 = 2.22 as vTotTrib. The parts are also summed
                                    // for the document total and the infCpl tax line.
                                    decimal dbIbptFede = Util.Moeda(decimal.Multiply((Convert.ToDecimal(drVendaItem["total"])), Convert.ToDecimal(drVendaItem["es1_tribtot"])) / 100, 2);
                                    decimal dbIbptEstad = Util.Moeda(decimal.Multiply((Convert.ToDecimal(drVendaItem["total"])), Convert.ToDecimal(drVendaItem["es1_tribestadual"])) / 100, 2);
                                    decimal dbIbptMunici = Util.Moeda(decimal.Multiply((Convert.ToDecimal(drVendaItem["total"])), Convert.ToDecimal(drVendaItem["es1_tribmunicipal"])) / 100, 2);
                                    if (dbIbptFede < 0)
                                    {
                                        dbIbptFede = 0;
                                    }
                                    if (dbIbptEstad < 0)
                                    {
                                        dbIbptEstad = 0;
                                    }
                                    if (dbIbptMunici < 0)
                                    {
                                        dbIbptMunici = 0;
                                    }
                                    var dbIbptTotal = dbIbptFede + dbIbptEstad + dbIbptMunici;
                                    if (dbIbptTotal < 0)
                                    {
                                        dbIbptTotal = 0;
                                    }
                                    write.WriteElementString("vTotTrib", DBHelper.gvgpt(Util.Moeda(dbIbptTotal, 2).ToString()));
                                    destribfed += dbIbptFede;
                                    destribest += dbIbptEstad;
                                    destribmun += dbIbptMunici;

                                    write.WriteStartElement("ICMS");
                                    // Valor_Beneficio gets the CST as text, the item value rounded
                                    // to 3 places, the reduced rate rounded to 2, the ICMS rate,
                                    // the product and the store. It runs before the switch, so
                                    // every ICMS group below reads the same value.
                                    if (bBeneficioFiscal)
                                    {
                                        dValorBeneficio = Util.Valor_Beneficio(iDadosCST.ToString(), Convert.ToDecimal(Util.Moeda(desvalor, 3).ToString()), Convert.ToDecimal(Util.Moeda(dAliqReduzida, 2).ToString()), Convert.ToDecimal(drVendaItem["valor"]), Convert.ToInt64(drVendaItem["codprod"]), Convert.ToInt32(sLoja));
                                    }
                                    // The ICMS group follows iDadosCST. 00 and 90 share one body,
                                    // 40, 41 and 50 write ICMS40, and 102 and 300 share ICMSSN102.
                                    // The values 90, 50 and 400 do not come from the literal
                                    // mapping above and can only come from CSTRegimeEspecial. A
                                    // value with no case leaves ICMS empty.
                                    switch (iDadosCST)
                                    {
                                        case 00:
                                        case 90:
                                            write.WriteStartElement(iDadosCST == 90 ? "ICMS90" : "ICMS00");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CST", iDadosCST.ToString().PadLeft(2, '0'));
                                            write.WriteElementString("modBC", "3");
                                            // The base is vProd minus desconto plus acrescimo and
                                            // frete. Because vProd already excluded acrescimo and
                                            // frete, this equals the stored total minus the
                                            // discount. A total of 10.50 with acrescimo 0.50 and
                                            // desconto 1.00 gives vProd 10.00 and vBC 9.50, and a
                                            // rate of 18 gives vICMS 1.71.
                                            decimal desTot = Util.Moeda(Util.Moeda(desvalor, 2) - Convert.ToDecimal(drVendaItem["desconto"]) + Convert.ToDecimal(drVendaItem["acrescimo"]) + Convert.ToDecimal(drVendaItem["frete"]), 2);
                                            write.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(desTot, 2).ToString()));
                                            desbcicms += desTot;
                                            desicms += Util.Moeda(desTot * Convert.ToDecimal(drVendaItem["valor"]) / 100, 2);
                                            write.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["valor"]), 2).ToString()));
                                            write.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(desTot * Convert.ToDecimal(drVendaItem["valor"]) / 100, 2).ToString()));
                                            if (bBeneficioFiscal)
                                            {
                                                // The benefit block is entered when the store is
                                                // outside the reducaobase UFs or the benefit is
                                                // positive. vICMSDeson with motDesICMS 9 is written,
                                                // and icmsdeson grows, only when the rounded benefit
                                                // is above 0.
                                                if (reducaobase == false || dValorBeneficio > 0)
                                                {
                                                    if (Util.Moeda(dValorBeneficio, 2) > 0)
                                                    {
                                                        write.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(dValorBeneficio, 2).ToString()));
                                                        write.WriteElementString("motDesICMS", "9");
                                                        icmsdeson += Util.Moeda(dValorBeneficio, 2);
                                                    }
                                                }
                                            }
                                            write.WriteEndElement();
                                            break;
                                        case 20:
                                            write.WriteStartElement("ICMS20");
                                            // The ICMS20 base is the total minus the discount,
                                            // scaled by dAliqReduzida percent. For example 10.00 ×
                                            // 40 / 100 = 4.00, written with pRedBC 40.00, and a 12
                                            // rate then gives vICMS 0.48.
                                            desTot = Util.Moeda(Util.Moeda(desvalor, 2) - Convert.ToDecimal(drVendaItem["desconto"]) + Convert.ToDecimal(drVendaItem["acrescimo"]) + Convert.ToDecimal(drVendaItem["frete"]), 2);
                                            desTot = Util.Moeda(Convert.ToDecimal((desTot * dAliqReduzida) / 100), 2);
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CST", iDadosCST.ToString().PadLeft(2, '0'));
                                            write.WriteElementString("modBC", "3");
                                            write.WriteElementString("pRedBC", DBHelper.gvgpt(Util.Moeda(dAliqReduzida, 2).ToString()));
                                            write.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(desTot, 2).ToString()));
                                            desbcicms += desTot;
                                            // A fixed rate returned by RetornarAliquotaReducao
                                            // replaces the item's rate for both pICMS and vICMS,
                                            // and only in this group.
                                            if (dAliqICMSExpCorpoFixo != 0)
                                            {
                                                desicms += Util.Moeda(desTot * dAliqICMSExpCorpoFixo / 100, 2);
                                                write.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(dAliqICMSExpCorpoFixo, 2).ToString()));
                                                write.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(desTot * dAliqICMSExpCorpoFixo / 100, 2).ToString()));
                                            }
                                            else
                                            {
                                                desicms += Util.Moeda(desTot * Convert.ToDecimal(drVendaItem["valor"]) / 100, 2);
                                                write.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["valor"]), 2).ToString()));
                                                write.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(desTot * Convert.ToDecimal(drVendaItem["valor"]) / 100, 2).ToString()));
                                            }
                                            if (bBeneficioFiscal)
                                            {
                                                if (reducaobase == false || dValorBeneficio > 0)
                                                {
                                                    if (Util.Moeda(dValorBeneficio, 2) > 0)
                                                    {
                                                        write.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(dValorBeneficio, 2).ToString()));
                                                        write.WriteElementString("motDesICMS", "9");
                                                    }
                                                    // In this group the rounded benefit is added to
                                                    // icmsdeson whenever the outer test passes, whether
                                                    // or not vICMSDeson was written. ICMS40 below does
                                                    // the same.
                                                    icmsdeson += Util.Moeda(dValorBeneficio, 2);
                                                }
                                            }
                                            write.WriteEndElement();
                                            break;
                                        case 40:
                                        case 41:
                                        case 50:
                                            // CST 40, 41 and 50 all write the ICMS40 group with
                                            // their own CST padded to 2 digits. The benefit rule
                                            // is the same as in ICMS20.
                                            write.WriteStartElement("ICMS40");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CST", iDadosCST.ToString().PadLeft(2, '0'));
                                            if (bBeneficioFiscal)
                                            {
                                                if (reducaobase == false || dValorBeneficio > 0)
                                                {
                                                    if (Util.Moeda(dValorBeneficio, 2) > 0)
                                                    {
                                                        write.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(dValorBeneficio, 2).ToString()));
                                                        write.WriteElementString("motDesICMS", "9");
                                                    }
                                                    icmsdeson += Util.Moeda(dValorBeneficio, 2);
                                                }
                                            }
                                            write.WriteEndElement();
                                            break;
                                        case 60:
                                            // ICMS60 carries only the origin and CST, so these
                                            // items add nothing to the ICMS base or value totals.
                                            write.WriteStartElement("ICMS60");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CST", iDadosCST.ToString().PadLeft(2, '0'));
                                            write.WriteEndElement();
                                            break;
                                        case 102:
                                        case 300:
                                            // The Simples groups write the CSOSN padded to 3
                                            // digits. 102 and 300 share ICMSSN102, and none of
                                            // these groups adds to the ICMS totals.
                                            write.WriteStartElement("ICMSSN102");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CSOSN", iDadosCST.ToString().PadLeft(3, '0'));
                                            write.WriteEndElement();
                                            break;
                                        case 400:
                                            write.WriteStartElement("ICMSSN400");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CSOSN", iDadosCST.ToString().PadLeft(3, '0'));
                                            write.WriteEndElement();
                                            break;
                                        case 500:
                                            write.WriteStartElement("ICMSSN500");
                                            write.WriteElementString("orig", drVendaItem["es1_origem"].ToString());
                                            write.WriteElementString("CSOSN", iDadosCST.ToString().PadLeft(3, '0'));
                                            write.WriteEndElement();
                                            break;
                                    };
                                    write.WriteEndElement();
                                    // PIS and COFINS are written only when
                                    // PDV_NFCE_GERAR_PIS_COFINS is "1" and es1_cstpis is not
                                    // blank. A CST outside the listed cases writes neither group.
                                    // Convert.ToInt32 turns text such as "01" into 1, which
                                    // matches case 01.
                                    if (DBHelper.LerParametro("PDV_NFCE_GERAR_PIS_COFINS") == "1" && drVendaItem["es1_cstpis"] != null && drVendaItem["es1_cstpis"].ToString().Trim() != "")
                                    {
                                        int gauTipoTributacao = Convert.ToInt32(drVendaItem["es1_cstpis"]);
                                        switch (gauTipoTributacao)
                                        {
                                            case 01:
                                            case 02:
                                                write.WriteStartElement("PIS");
                                                // The PIS base for CST 01 and 02 is quantity × unit
                                                // price minus desconto plus acrescimo and frete. For
                                                // example, 2 × 5.25 = 10.50 with no adjustments and
                                                // tab_valor 1.65 gives vPIS 0.17, and despis adds
                                                // that rounded value.
                                                var BasePisAliquota = Util.Moeda(((decimal.Multiply(dAuxValUnitComercial, dAuxQtdComercial)) - (Convert.ToDecimal(drVendaItem["desconto"])) + (Convert.ToDecimal(drVendaItem["acrescimo"])) + (Convert.ToDecimal(drVendaItem["frete"]))), 2);
                                                write.WriteStartElement("PISAliq");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(BasePisAliquota, 2).ToString()));
                                                write.WriteElementString("pPIS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["tab_valor"]), 2).ToString()));
                                                write.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(BasePisAliquota * Convert.ToDecimal(drVendaItem["tab_valor"]) / 100, 2).ToString()));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                despis += Util.Moeda(BasePisAliquota * Convert.ToDecimal(drVendaItem["tab_valor"]) / 100, 2);
                                                break;
                                            case 03:
                                                write.WriteStartElement("PIS");
                                                // CST 03 uses the quantity rounded to 2 as qBCProd
                                                // and tab_valor as the rate, still divided by 100.
                                                // For example, 3.00 × 2.00 / 100 gives vPIS 0.06.
                                                BasePisAliquota = Util.Moeda(dAuxQtdComercial, 2);
                                                write.WriteStartElement("PISQtde");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("qBCProd", DBHelper.gvgpt(Util.Moeda(BasePisAliquota, 2).ToString()));
                                                write.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["tab_valor"]), 2).ToString()));
                                                write.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(BasePisAliquota * Convert.ToDecimal(drVendaItem["tab_valor"]) / 100, 2).ToString()));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                despis += Util.Moeda(BasePisAliquota * Convert.ToDecimal(drVendaItem["tab_valor"]) / 100, 2);
                                                break;
                                            case 04:
                                            case 05:
                                            case 06:
                                            case 07:
                                            case 08:
                                            case 09:
                                                // The non-taxed CSTs write only their code inside
                                                // PISNT and add nothing to despis.
                                                write.WriteStartElement("PIS");
                                                write.WriteStartElement("PISNT");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                break;
                                            case 49:
                                            case 50:
                                            case 51:
                                            case 52:
                                            case 53:
                                            case 54:
                                            case 55:
                                            case 56:
                                            case 60:
                                            case 61:
                                            case 62:
                                            case 63:
                                            case 64:
                                            case 65:
                                            case 66:
                                            case 67:
                                            case 70:
                                            case 71:
                                            case 72:
                                            case 73:
                                            case 74:
                                            case 75:
                                            case 98:
                                            case 99:
                                                // The other CSTs write a zero base, rate and value
                                                // in PISOutr, so despis is unchanged.
                                                write.WriteStartElement("PIS");
                                                write.WriteStartElement("PISOutr");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("qBCProd", "0");
                                                write.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                                                write.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                break;
                                        }

                                        switch (gauTipoTributacao)
                                        {
                                            case 01:
                                            case 02:
                                                write.WriteStartElement("COFINS");
                                                // The COFINS base for CST 01 and 02 starts from
                                                // lv.total rounded to 2, not from quantity × unit
                                                // price, then subtracts desconto and adds acrescimo
                                                // and frete. A total of 10.50 with desconto 1.00 and
                                                // tab_cofins 7.60 gives 9.50 × 7.60 / 100 = 0.72.
                                                var BaseCofinsitem = Util.Moeda((Util.Moeda(Convert.ToDecimal(drVendaItem["total"]), 2) - (Convert.ToDecimal(drVendaItem["desconto"])) + (Convert.ToDecimal(drVendaItem["acrescimo"])) + (Convert.ToDecimal(drVendaItem["frete"]))), 2);
                                                write.WriteStartElement("COFINSAliq");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(BaseCofinsitem, 2).ToString()));
                                                write.WriteElementString("pCOFINS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["tab_cofins"]), 2).ToString()));
                                                write.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(BaseCofinsitem * Convert.ToDecimal(drVendaItem["tab_cofins"]) / 100, 2).ToString()));
                                                write.WriteEndElement();
                                                descofins += Util.Moeda(BaseCofinsitem * Convert.ToDecimal(drVendaItem["tab_cofins"]) / 100, 2);
                                                write.WriteEndElement();
                                                break;
                                            case 03:
                                                write.WriteStartElement("COFINS");
                                                // The COFINS CST 03 base is lv.quant rounded to 2,
                                                // even for atacarejo rows where PIS uses
                                                // logatacarejo's qtde.
                                                BaseCofinsitem = Util.Moeda((Convert.ToDecimal(drVendaItem["quant"])), 2);
                                                write.WriteStartElement("COFINSQtde");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("qBCProd", DBHelper.gvgpt(Util.Moeda(BaseCofinsitem, 2).ToString()));
                                                write.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(drVendaItem["tab_cofins"]), 2).ToString()));
                                                write.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(BaseCofinsitem * Convert.ToDecimal(drVendaItem["tab_cofins"]) / 100, 2).ToString()));
                                                write.WriteEndElement();
                                                descofins += Util.Moeda(BaseCofinsitem * Convert.ToDecimal(drVendaItem["tab_cofins"]) / 100, 2);
                                                write.WriteEndElement();
                                                break;
                                            case 04:
                                            case 05:
                                            case 06:
                                            case 07:
                                            case 08:
                                            case 09:
                                                write.WriteStartElement("COFINS");
                                                write.WriteStartElement("COFINSNT");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                break;
                                            case 49:
                                            case 50:
                                            case 51:
                                            case 52:
                                            case 53:
                                            case 54:
                                            case 55:
                                            case 56:
                                            case 60:
                                            case 61:
                                            case 62:
                                            case 63:
                                            case 64:
                                            case 65:
                                            case 66:
                                            case 67:
                                            case 70:
                                            case 71:
                                            case 72:
                                            case 73:
                                            case 74:
                                            case 75:
                                            case 98:
                                            case 99:
                                                write.WriteStartElement("COFINS");
                                                write.WriteStartElement("COFINSOutr");
                                                write.WriteElementString("CST", gauTipoTributacao.ToString().PadLeft(2, '0'));
                                                write.WriteElementString("qBCProd", "0");
                                                write.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                                                write.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                                                write.WriteEndElement();
                                                write.WriteEndElement();
                                                break;
                                        }
                                    }
                                    // Closes imposto and then det. The payment and total groups
                                    // that follow rely on both being closed here.
                                    write.WriteEndElement();
                                    //fim detalhamento do item
                                    write.WriteEndElement();
                                }
                            }
                            else
                            {
                                // No items after the cancellation filter gives cStat 9015. The
                                // writer is disposed before the temporary file is deleted, and the
                                // scratch table is dropped.
                                objRetorno.cStat = 9015;
                                objRetorno.xMotivo = "Recriar XML - Sem registro na tabela de venda ou com inconsistencia";
                                strErros = objRetorno.xMotivo;
                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                                if (write != null)
                                {
                                    write.Dispose();
                                }
                                if (dtItens != null)
                                {
                                    dtItens.Dispose();
                                }
                                if (dtClientes != null)
                                {
                                    dtClientes.Dispose();
                                }
                                if (dtLogCFe != null)
                                {
                                    dtLogCFe.Dispose();
                                }
                                csql = "drop table if exists " + sTabelaDados;
                                BaseModel.ExecutaQuery(csql);
                                if (bMSG)
                                {
                                    MessageBox.Show(strErros);
                                }
                                executar = false;
                                if (File.Exists(sAuxArq))
                                {
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                    File.Delete(sAuxArq);
                                }

                                return false;
                            }
                            // dtItens is disposed here only on the success path; from now on the
                            // item values live only in the running totals.
                            dtItens.Dispose();

                            // vNF is vProd minus discounts plus vFrete and vOutro, e.g. 50.00 -
                            // 3.00 + 0 + 0.30 = 47.30. The same value is the base for vTroco in
                            // layout 4.00 and for the received amount in infCpl.
                            decimal despag = destot - desdesc + desfrete + desacres;
                            // ICMSTot writes the sums gathered in the det loop. vFCP, vFCPST,
                            // vFCPSTRet and vIPIDevol appear only in 4.00, and vBCST, vST, vSeg,
                            // vII and vIPI are fixed at "0".
                            write.WriteStartElement("total");
                            write.WriteStartElement("ICMSTot");
                            write.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(desbcicms, 2).ToString()));
                            write.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(desicms, 2).ToString()));
                            write.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(icmsdeson, 2).ToString()));
                            if (sVersaoLayout == "4.00")
                            {
                                write.WriteElementString("vFCP", DBHelper.gvgpt(Util.Moeda(desfcpst, 2).ToString()));
                            }
                            write.WriteElementString("vBCST", "0");
                            write.WriteElementString("vST", "0");
                            if (sVersaoLayout == "4.00")
                            {
                                write.WriteElementString("vFCPST", "0");
                                write.WriteElementString("vFCPSTRet", "0");
                            }
                            write.WriteElementString("vProd", DBHelper.gvgpt(Util.Moeda(destot, 2).ToString()));
                            write.WriteElementString("vFrete", DBHelper.gvgpt(Util.Moeda(desfrete, 2).ToString()));
                            write.WriteElementString("vSeg", "0");
                            write.WriteElementString("vDesc", DBHelper.gvgpt(Util.Moeda(desdesc, 2).ToString()));
                            write.WriteElementString("vII", "0");
                            write.WriteElementString("vIPI", "0");
                            if (sVersaoLayout == "4.00")
                            {
                                write.WriteElementString("vIPIDevol", "0");
                            }
                            write.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(despis, 2).ToString()));
                            write.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(descofins, 2).ToString()));
                            write.WriteElementString("vOutro", DBHelper.gvgpt(Util.Moeda(desacres, 2).ToString()));
                            // vNF is despag, the same value the 4.00 change and the infCpl
                            // received amount are based on.
                            write.WriteElementString("vNF", DBHelper.gvgpt(Util.Moeda(despag, 2).ToString()));
                            write.WriteElementString("vTotTrib", DBHelper.gvgpt(Util.Moeda(destribfed + destribest + destribmun, 2).ToString()));
                            write.WriteEndElement();
                            write.WriteEndElement();

                            //grupo informações do transporte
                            write.WriteStartElement("transp");
                            // A delivery sale writes modFrete "2" and a transporta group filled
                            // with the store's CNPJ, name, IE, address and UF. Any other sale
                            // writes only modFrete "9".
                            if (bDelivery == true)
                            {
                                write.WriteElementString("modFrete", "2");
                                write.WriteStartElement("transporta");
                                write.WriteElementString("CNPJ", emp.CNPJ.ToString());
                                write.WriteElementString("xNome", emp.emp_razao.ToString());
                                write.WriteElementString("IE", emp.IE.ToString());
                                if (emp.emp_endereco.ToString() != "")
                                {
                                    write.WriteElementString("xEnder", emp.emp_endereco.ToString());
                                }
                                else
                                {
                                    write.WriteElementString("xEnder", "ENDERECO NAO INFORMADO");
                                }

                                // xMun gets CidadeIBGE when it is numeric and non-zero. Otherwise
                                // it gets the ibge column of the cidades row whose cidade equals
                                // that same text.
                                if (!Util.IsNumeric(emp.CidadeIBGE) || Convert.ToDouble(emp.CidadeIBGE) == 0)
                                {
                                    write.WriteElementString("xMun", DBHelper.LerNome("cidades", "cidade = '" + emp.CidadeIBGE.ToString() + "'", "ibge", "C").ToString().Trim());
                                }
                                else
                                {
                                    write.WriteElementString("xMun", emp.CidadeIBGE.ToString());
                                }
                                write.WriteElementString("UF", emp.UF.ToString());
                                write.WriteEndElement();
                            }
                            else
                            {
                                write.WriteElementString("modFrete", "9");
                            }
                            write.WriteEndElement();

                            // Payments come from the fin table named log, store, fin, then year
                            // and month, like the cfe table. Rows are ordered by finalizer codigo,
                            // which sets the order of the pag or detPag groups.
                            csql = "select lf.data, lf.cupom ,lf.caixa, lf.loja, lf.codigo, lf.descricao, lf.valor, lf.troco, lf.valorliq, lf.desconto, lf.totdesc ";
                            csql += "from ";
                            csql += "log" + sLoja.PadLeft(3, '0') + "fin" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yy") + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("MM") + " lf ";
                            csql += "where lf.empresa = " + sLoja + " and lf.caixa = '" + drDestaque["caixa"].ToString().PadLeft(3, '0') + "' and lf.data = '" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yyyy-MM-dd") + "' and lf.cupom = '" + drDestaque["rv"].ToString().PadLeft(6, '0') + "'";
                            csql += " order by lf.codigo asc";
                            dtClientes = BaseModel.ExecutaQueryDT(csql);
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " inserindo registro de pagamento. csql = " + csql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            decimal vFormaPagto = 0;
                            decimal vDadoTroco = 0;
                            decimal desdescpag = 0;
                            if (dtClientes != null && dtClientes.Rows.Count != 0)
                            {
                                // Layout 3.10 writes one pag group per payment row. Layout 4.00
                                // writes one pag group with a detPag per row and an optional
                                // vTroco.
                                switch (sVersaoLayout)
                                {
                                    case "3.10":
                                        foreach (DataRow dr2 in dtClientes.Rows)
                                        {
                                            // tPag comes from finalizadoras.codMPSATNFCe. An empty
                                            // code becomes 99, and code 90 becomes 99 when the
                                            // row's valorliq is positive.
                                            sDadosGTIN = DBHelper.LerNome("finalizadoras", "codigo = " + dr2["codigo"].ToString(), "codMPSATNFCe", "C");
                                            switch (sDadosGTIN)
                                            {
                                                case "":
                                                    sDadosGTIN = "99";
                                                    break;
                                                case "90":
                                                    if (Convert.ToDecimal(dr2["valorliq"]) > 0)
                                                    {
                                                        sDadosGTIN = "99";
                                                    }
                                                    break;
                                            }
                                            // Codes 3 and 4 need a matching logtef row for store,
                                            // coupon, caixa, date and amount in logtef followed by
                                            // yy and MM. No row, or any exception in the lookup,
                                            // switches the code to 99. dtLogTef is read only for
                                            // its row count.
                                            if (sDadosGTIN == "3" || sDadosGTIN == "4")
                                            {
                                                //Consulta dados para TAG Card
                                                try
                                                {
                                                    sDadosCPROD = "where cast(lt.empresa AS SIGNED) = " + dr2["loja"] + " and cast(lt.cupom AS SIGNED) = " + dr2["cupom"] + " and lt.caixa = '" + dr2["caixa"].ToString().PadLeft(3, '0') + "' AND lt.emissao = '" + Convert.ToDateTime(dr2["data"]).ToString("yyyy-MM-dd") + "'";
                                                    sDadosCPROD = sDadosCPROD + " AND lt.valor = "+ DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(dr2["valor"]),2).ToString()) + "";
                                                    
                                                    csql = "select lt.nsusitef, lt.bandeira, lt.autorizadora, lt.cod_estabelecimento from logtef" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yy") + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("MM") + " lt ";
                                                    csql = csql + sDadosCPROD;
                                                    dtLogTef = BaseModel.ExecutaQueryDT(csql);
                                                    if (dtLogTef.Rows.Count==0)
                                                    {
                                                        sDadosGTIN = "99";
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                    sDadosGTIN = "99";
                                                }
                                            }
                                            write.WriteStartElement("pag");
                                            // In 3.10, vPag is valorliq plus the change summed so
                                            // far. Rows (20, change 0), (30, change 5) and (10,
                                            // change 0) give 20, 35 and 15, because vDadoTroco
                                            // still holds the earlier 5.
                                            vDadoTroco += Convert.ToDecimal(dr2["troco"]);
                                            desdescpag += Convert.ToDecimal(dr2["desconto"]);
                                            vFormaPagto = Convert.ToDecimal(dr2["valorliq"]);
                                            if (vDadoTroco > 0)
                                            {
                                                vFormaPagto = vFormaPagto + vDadoTroco;
                                            }
                                            write.WriteElementString("tPag", sDadosGTIN.PadLeft(2, '0'));
                                            write.WriteElementString("vPag", DBHelper.gvgpt(Util.Moeda(vFormaPagto, 2).ToString()));
                                            // The card group with tpIntegra 2 is written for codes
                                            // 17, 3 and 4. This is tested after the TEF fallback,
                                            // so a 3 or 4 without a logtef row gets no card group.
                                            if (sDadosGTIN == "17" || sDadosGTIN == "3" || sDadosGTIN == "4")
                                            {
                                                write.WriteStartElement("card");
                                                write.WriteElementString("tpIntegra", "2");
                                                write.WriteEndElement();
                                            }
                                            write.WriteEndElement();
                                        }
                                        break;
                                    case "4.00":
                                        write.WriteStartElement("pag");
                                        decimal vlFormaPagto = 0;
                                        foreach (DataRow dr2 in dtClientes.Rows)
                                        {
                                            // The 4.00 path turns only an empty code into 99. It
                                            // has no special handling for code 90.
                                            sDadosGTIN = DBHelper.LerNome("finalizadoras", "codigo = " + dr2["codigo"].ToString(), "codMPSATNFCe", "C");
                                            if (sDadosGTIN == "")
                                            {
                                                sDadosGTIN = "99";
                                            }

                                            if (sDadosGTIN == "3" || sDadosGTIN == "4")
                                            {
                                                //Consulta dados para TAG Card
                                                try
                                                {
                                                    sDadosCPROD = "where cast(lt.empresa AS SIGNED) = " + dr2["loja"] + " and cast(lt.cupom AS SIGNED) = " + dr2["cupom"] + " and lt.caixa = '" + dr2["caixa"].ToString().PadLeft(3, '0') + "' AND lt.emissao = '" + Convert.ToDateTime(dr2["data"]).ToString("yyyy-MM-dd") + "'";
                                                    sDadosCPROD = sDadosCPROD + " AND lt.valor = " + DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(dr2["valor"]), 2).ToString()) + "";
                                                    csql = "select lt.nsusitef, lt.bandeira, lt.autorizadora, lt.cod_estabelecimento from logtef" + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("yy") + Convert.ToDateTime(drDestaque["dt_doc"]).ToString("MM") + " lt ";
                                                    csql = csql + sDadosCPROD;
                                                    dtLogTef = BaseModel.ExecutaQueryDT(csql);
                                                    if (dtLogTef.Rows.Count == 0)
                                                    {
                                                        sDadosGTIN = "99";
                                                    }
                                                }
                                                catch (Exception)
                                                {
                                                    sDadosGTIN = "99";
                                                }
                                            }
                                            write.WriteStartElement("detPag");
                                            // indPag is read per finalizer from
                                            // finalizadoras.indPag. vPag is valorliq. vlFormaPagto
                                            // sums valorliq, vDadoTroco sums the troco column, and
                                            // desdescpag sums the discount column for infCpl.
                                            sIndPag = DBHelper.LerNome("finalizadoras", "codigo = " + dr2["codigo"].ToString(), "indPag", "N");
                                            write.WriteElementString("indPag", sIndPag);
                                            write.WriteElementString("tPag", sDadosGTIN.PadLeft(2, '0'));
                                            write.WriteElementString("vPag", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(dr2["valorliq"]), 2).ToString()));
                                            vlFormaPagto += Convert.ToDecimal(dr2["valorliq"].ToString());
                                            vDadoTroco += Convert.ToDecimal(dr2["troco"].ToString());
                                            desdescpag += Convert.ToDecimal(dr2["desconto"]);
                                            if (sDadosGTIN == "17" || sDadosGTIN == "3" || sDadosGTIN == "4")
                                            {
                                                write.WriteStartElement("card");
                                                write.WriteElementString("tpIntegra", "2");
                                                write.WriteEndElement();
                                            }
                                            write.WriteEndElement();
                                        }
                                        // When the total paid exceeds vNF, vTroco is the
                                        // difference, formatted with Util.gVgPt, and it replaces
                                        // the summed troco column. Paying 50.00 against 47.30
                                        // gives 2.70. Otherwise no vTroco is written and
                                        // vDadoTroco keeps the summed troco column for infCpl.
                                        if (vlFormaPagto > despag)
                                        {
                                            vDadoTroco = Util.Moeda(vlFormaPagto - despag, 2);

                                            string sDadosNomeCFOP1 = Util.gVgPt(vDadoTroco.ToString(),false).ToString();
                                            write.WriteElementString("vTroco", sDadosNomeCFOP1);
                                        }
                                        write.WriteEndElement();
                                        break;
                                }
                            }
                            else
                            {
                                // No payment rows gives cStat 9021. strErros holds a text naming
                                // the logfin table, different from xMotivo. Cleanup matches the
                                // missing-items path, except that dtItens was already disposed.
                                objRetorno.cStat = 9021;
                                objRetorno.xMotivo = "Recriar XML - Sem registro na tabela de pagamento ou com inconsistencia";
                                strErros = "Não foi possível localizar registro na tabela de pagamento (logfin).";
                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                                if (write != null)
                                {
                                    write.Dispose();
                                }
                                if (dtClientes != null)
                                {
                                    dtClientes.Dispose();
                                }
                                if (dtLogCFe != null)
                                {
                                    dtLogCFe.Dispose();
                                }
                                csql = "drop table if exists " + sTabelaDados;
                                BaseModel.ExecutaQuery(csql);
                                if (bMSG)
                                {
                                    MessageBox.Show(strErros);
                                }
                                executar = false;
                                if (File.Exists(sAuxArq))
                                {
                                    GC.Collect();
                                    GC.WaitForPendingFinalizers();
                                    File.Delete(sAuxArq);
                                }

                                return false;
                            }
                            // These fallbacks apply only when both the venda row and the items
                            // left the date or hour empty. Convert.ToDateTime below parses them
                            // for the infCpl header.
                            if (sDadosVendaData == "")
                            {
                                sDadosVendaData = DateTime.Now.Date.ToString("yyyy/MM/dd");
                            }
                            if (sDadosVendaHora == "")
                            {
                                sDadosVendaHora = DateTime.Now.Date.ToString("HH:mm");
                            }
                            write.WriteStartElement("infAdic");
                            if (desfcpst!=0)
                            {
                                write.WriteElementString("infAdFisco", "Fundo Combate a Pobreza(FCP): R$ " + DBHelper.gvgpt(Util.Moeda(desfcpst, 2).ToString()));
                            }
                            // The infCpl header is "dd/MM/yy HH:mm - RV: … - PDV: … - OPR: …". sRV
                            // and sCaixa are strings, so {0:D6} and {0:D3} leave them unchanged:
                            // the RV shows unpadded and the PDV as padded at the start, or empty
                            // when no caixa filter was given.
                            string sDados = Convert.ToDateTime(sDadosVendaData).ToString("dd/MM/yy") + " " + Convert.ToDateTime(sDadosVendaHora).ToString("HH:mm") + " - RV: " + string.Format("{0:D6}", sRV) + " - PDV: " + string.Format("{0:D3}", sCaixa) + " - OPR: " + sDadosOperador;
                            // With change, the received amount is vNF plus the change, so 47.30 +
                            // 2.70 shows as 50.00, followed by the change itself.
                            if (vDadoTroco != 0)
                            {
                                sDados = sDados + " |Valor Recebimento: R$" + DBHelper.gvgpt(Util.Moeda(despag + vDadoTroco, 2).ToString());
                                sDados = sDados + " |Valor do Troco: R$" + DBHelper.gvgpt(Util.Moeda(vDadoTroco, 2).ToString());
                            }
                            // The subtotal discount comes from the payment rows' desconto column,
                            // not from the item discounts in vDesc.
                            if (desdescpag > 0)
                            {
                                sDados = sDados + " |Desconto Sub-Total: R$" + DBHelper.gvgpt(Util.Moeda(desdescpag, 2).ToString());
                            }
                            // The customer lines use the cleaned oDadosDest values, separated by
                            // "|". The CPF label is used for an 11-character document and CNPJ
                            // otherwise, and OBSERVACAO NF is added only when cg1_obsnfs had text.
                            if (oDadosDest.sCPFCNPJ != "")
                            {
                                sDados = sDados + "|** Dados Identif. Cliente: **|NOME  : " + oDadosDest.sNomeRazao;
                                if (oDadosDest.sCPFCNPJ.Length == 11)
                                {
                                    sDados = sDados + "|CPF  : " + oDadosDest.sCPFCNPJ;
                                }
                                else
                                {
                                    sDados = sDados + "|CNPJ  : " + oDadosDest.sCPFCNPJ;
                                }
                                sDados = sDados + "|ENDER.: " + oDadosDest.sLogradouro;
                                sDados = sDados + "|BAIRRO: " + oDadosDest.sBairro;
                                sDados = sDados + "|MUN: " + oDadosDest.sNomeMunic;
                                sDados = sDados + "|CEP: " + oDadosDest.sCEP;
                                if (oDadosDest.sObservacao.ToString() != "")
                                {
                                    sDados = sDados + "|OBSERVACAO NF: " + oDadosDest.sObservacao;
                                }
                            }
                            // The percentage is (100 / destot) × taxes, so 6.50 of taxes on a
                            // vProd of 50.00 shows as 13.00%.
                            if ((destribfed + destribest + destribmun) > 0)
                            {
                                sDados = sDados + "|Valor Total Aprox. dos Tributos:R$ " + DBHelper.gvgpt(Util.Moeda((destribfed + destribest + destribmun), 2).ToString()) + "(" + DBHelper.gvgpt(Util.Moeda((100 / destot) * (destribfed + destribest + destribmun), 2).ToString()) + "%)";
                                sDados = sDados + "|Federais: R$ " + DBHelper.gvgpt(Util.Moeda(destribfed, 2).ToString()) + " Estaduais: R$ " + DBHelper.gvgpt(Util.Moeda(destribest, 2).ToString()) + " Municipais: R$ " + DBHelper.gvgpt(Util.Moeda(destribmun, 2).ToString()) + "|Fonte: IBPT";
                            }
                            write.WriteStartElement("infCpl");
                            // The text is trimmed, line breaks become spaces, and it is written as
                            // CDATA, so the "|" separators and any other characters pass
                            // unescaped.
                            write.WriteCData(sDados.Trim().Replace(Environment.NewLine, " "));
                            write.WriteEndElement();
                            write.WriteEndElement();
                            write.WriteEndElement();
                            write.WriteEndElement();
                            // Close flushes the writer and releases sAuxArq, which both branches
                            // below reload from disk.
                            write.Close();
                            // A folder named with today's date as ddMMyy is created under
                            // Recriar_XML, and the final message names it. The document itself
                            // goes to PathFile.
                            if (!Directory.Exists(sBase + "\\Recriar_XML\\" + DateTime.Now.Date.ToString("ddMMyy")))
                            {
                                Directory.CreateDirectory(sBase + "\\Recriar_XML\\" + DateTime.Now.Date.ToString("ddMMyy"));
                            }
                            // Any existing PathFile is deleted first, so that SalvarXML writes a
                            // new file and File.Move, which fails on an existing target, can run.
                            if (File.Exists(PathFile))
                            {
                                File.Delete(PathFile);
                            }
                            // With a protocol, the temporary XML is loaded, signed and validated
                            // with the store's data, and wrapped with the protocol (after
                            // Util.RemoveXMLDefinition) inside nfeProc, whose versao is the
                            // layout.
                            if (!string.IsNullOrEmpty(Str_xmlProt))
                            {
                                xmlRecriar.Load(sAuxArq);
                                string sErrorMsg = "";
                                string sSignedXML = "";
                                // The SefazService environment comes from the store's
                                // PDV_NFCE_TIPO_AMBIENTE parameter, not from iTPAmb.
                                clsNFCe NFCeAssinar = new clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, int.Parse(emp.Emp_Codigo))), (int)CodigoModelo.NFCe));
                                NFCeAssinar.AssinarValidar(xmlRecriar.InnerXml, ref sErrorMsg, ref sSignedXML, emp, true, false);

                                xmlRecriar.LoadXml(sSignedXML);
                                xmlRecriar.LoadXml("<nfeProc versao=\"" + sVersaoLayout + "\">" + xmlRecriar.InnerXml + Util.RemoveXMLDefinition(Str_xmlProt) + "</nfeProc>");
                                // From here on sDadosVendaData holds the whole XML text, not a
                                // date.
                                sDadosVendaData = xmlRecriar.InnerXml;

                                // In this branch AnalisarXML gets the nfeProc text but its return
                                // value is not used, so the saved file is the nfeProc built above.
                                // The temporary file stays on disk and is deleted only if it is
                                // still sAuxArq when the method ends.
                                if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(sLoja))) > 0)
                                {
                                    clsInfRespTecnico mdlInfRespTecnico = clsInfRespTecnico.LocalizarRegistro(emp.UF.ToString());
                                    mdlInfRespTecnico.AnalisarXML(sDadosVendaData, Convert.ToInt32(sLoja));
                                }

                                xmlRecriar.LoadXml(sDadosVendaData);
                                Util.SalvarXML(xmlRecriar.InnerXml, PathFile);
                            }
                            else
                            {
                                // Without a protocol the unsigned NFe is kept. AnalisarXML's
                                // result replaces the text only when it is not empty. The text is
                                // then saved back to the temporary file and moved to PathFile
                                // after an 800 ms pause.
                                xmlRecriar.Load(sAuxArq);

                                sDadosVendaData = xmlRecriar.InnerXml;

                                if (Convert.ToInt32(DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(sLoja))) > 0)
                                {
                                    clsInfRespTecnico mdlInfRespTecnico = clsInfRespTecnico.LocalizarRegistro(emp.UF.ToString());
                                    sDados = mdlInfRespTecnico.AnalisarXML(sDadosVendaData, Convert.ToInt32(sLoja));
                                    if (!string.IsNullOrEmpty(sDados))
                                    {
                                        sDadosVendaData = sDados;
                                    }
                                }

                                xmlRecriar.LoadXml(sDadosVendaData);
                                Util.SalvarXML(xmlRecriar.InnerXml, sAuxArq);
                                Thread.Sleep(800);
                                File.Move(sAuxArq, PathFile);
                            }

                            // The success log includes the complete XML text of the document.
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " recriado com sucesso, arquivo: " + PathFile + " xml: " + xmlRecriar.InnerXml, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        }
                    }
                    // Reached only when every row produced a file, so dtLogCFe is disposed before
                    // the final message and cleanup.
                    if (dtLogCFe != null) {
                        dtLogCFe.Dispose();
                    }
                    if (bMSG)
                    {
                        MessageBox.Show("O Processamento foi finalizado. Os arquivos foram gerados em " + sBase + "\\Recriar_XML\\" + DateTime.Now.Date.ToString("ddMMyy") + "\\");
                    }
                    Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " foi recriado com sucesso!", "", "", false, false, false, false, TipoLog.WSlinear);

                    // Only the last document's sAuxArq and scratch table are still referenced
                    // here; each is removed if it still exists.
                    if (File.Exists(sAuxArq))
                    {
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        File.Delete(sAuxArq);
                    }
                    csql = "drop table if exists " + sTabelaDados;
                    BaseModel.ExecutaQuery(csql);
                    // Returns true without setting cStat, so callers read success from the return
                    // value.
                    return true;
                }
                catch (Exception ex)
                {
                    // The catch sets cStat 9999 and builds xMotivo from sRV, sNF and whatever
                    // strErros held. ex.Message appears only in the message box, so with bMSG
                    // false the exception text is lost.
                    objRetorno.cStat = 9999;
                    objRetorno.xMotivo = "RV: " + sRV + " / NF: " + sNF + " - " + strErros;
                    strErros = objRetorno.xMotivo;
                    Util.CriarLog(objRetorno.xMotivo, "clsRecriar", "RecriarXMLMYSQL");
                    // The temporary file and scratch table named at the moment of the failure are
                    // removed, so a failure partway through a document leaves neither behind.
                    if (File.Exists(sAuxArq))
                    {
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        File.Delete(sAuxArq);
                    }
                    csql = "drop table if exists " + sTabelaDados;
                    BaseModel.ExecutaQuery(csql);
                    if (bMSG)
                    {
                        MessageBox.Show("Ocorreu uma falha ao recriar arquivo: " + ex.Message);
                    }
                    return false;
                }
            }
            else
            {
                // Reached only when the month check failed. objRetorno keeps its fresh instance
                // and strErros stays empty.
                return false;
            }
        }
    }
}
