/*
 * Builds pieces of an NFC-e document by writing elements to a shared XmlTextWriter: fuel data,
 * freight, the totals flag, payments, transport and the infAdic block. It also builds SQL criteria
 * for per-store, per-month log tables, and compares a sale's log total against its financial log
 * total. For the contingency path it works out the emission type from the file row, rewrites the
 * access key, and signs, protocols and saves the XML. State moves between helpers through ref and
 * out parameters such as tmp, csql, sCriterio and vTroco. InformacaoAdicional closes the writer,
 * so it must be the last section written.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        /// <summary>
        /// Writes infAdProd only when sAux has text. The element is always written empty, so only
        /// the presence of text in sAux matters.
        /// </summary>
        private static void Detalhamento_InformacaoAdicionalProduto(string sAux, System.Xml.XmlTextWriter writer)
        {
            if (!string.IsNullOrEmpty(sAux))
            {
                writer.WriteElementString("infAdProd", "");
            }
        }

        /// <summary>
        /// Writes a comb group only when es1_combustivel equals 1 and anp_cod is not empty; any
        /// other product gets no fuel data. cProdANP is the trimmed code cut to its first 9
        /// characters, and the same cut value is used for the code comparison below.
        /// </summary>
        private static void Detalhamento_Combustivel(System.Xml.XmlTextWriter writer, System.Data.DataRow rsProd, Empresa clsEmp)
        {
            if (rsProd["es1_combustivel"] != null && Convert.ToInt16(rsProd["es1_combustivel"]) == 1 && !string.IsNullOrEmpty(rsProd["anp_cod"].ToString()))
            {
                writer.WriteStartElement("comb");
                writer.WriteElementString("cProdANP", Util.Left(rsProd["anp_cod"].ToString().Trim(), 9));
                if (rsProd["anp_descricao"].ToString() != null)
                {
                    writer.WriteElementString("descANP", rsProd["anp_descricao"].ToString());
                }
                else
                {
                    writer.WriteElementString("descANP", "SEM DESCRICAO");
                }

                // Only this exact 9-character product code adds the pGNn and vPart children. pGNn
                // is written only when anp_mixgn is numeric and above zero.
                if (Util.Left(rsProd["anp_cod"].ToString().Trim(), 9).Equals("210203001"))
                {
                    if (rsProd["anp_mixgn"] != null && Util.IsNumeric(rsProd["anp_mixgn"]) && Convert.ToDouble(rsProd["anp_mixgn"]) > 0)
                    {
                        // pGNn is rounded to 4 decimals with Util.Moeda, while vPart below uses 2.
                        writer.WriteElementString("pGNn", EvneNex.DB.DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["anp_mixgn"]), 4).ToString()));
                    }
                    if (rsProd["es1_vpart"] != null)
                    {
                        writer.WriteElementString("vPart", EvneNex.DB.DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["es1_vpart"]), 2).ToString()));
                    }
                }

                // UFCons comes from the emitting company's UF, not from the product row.
                writer.WriteElementString("UFCons", clsEmp.UF);
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// indTot is always written as 1 for every item.
        /// </summary>
        private static void Detalhamento_IndiceTotalizacao(System.Xml.XmlTextWriter writer)
        {
            writer.WriteElementString("indTot", "1");
        }

        /// <summary>
        /// Returns true only when the financial log total and the sale log total for the same sale
        /// differ by more than 0.02 in either direction. It returns false when the sale total is
        /// zero or negative, when the difference is within tolerance, and when anything throws;
        /// errors are logged, not rethrown.
        /// </summary>
        private bool ValidaLogVendaLogFin(string sLoja, string sCriterio, DataRow rs)
        {
            decimal decTotalFin = new decimal();
            decimal decTotalVenda = new decimal();
            bool bResultado = false;
            decimal rsVlrTotal = new decimal();
            try
            {
                // Sale table name is "log", the store code padded to 3 digits, "venda", then month
                // and year as two digits each. For store 7 and month 03 of year 24 this gives
                // log007venda0324. Both tables get the alias lv so the same criterion fits either
                // one.
                string tabelaLogVenda = "log" + sLoja.PadLeft(3, '0') + "venda"
                    + Convert.ToDateTime(rs["data"]).ToString("MM")
                    + Convert.ToDateTime(rs["data"]).ToString("yy")
                    + " lv ";

                // Financial table name puts year before month (yyMM), the same order
                // Filtros_Pagamento uses for its fin table.
                string tabelaLogFin = "log" + sLoja.PadLeft(3, '0') + "fin"
                    + Convert.ToDateTime(rs["data"]).ToString("yy")
                    + Convert.ToDateTime(rs["data"]).ToString("MM")
                    + " lv ";
                // Drops the "where" keyword so the criterion can be passed to LerNome. A "lv.data
                // <=" bound is narrowed to an exact-date match.
                string strCriterioVenda = sCriterio.Replace("where", "");
                strCriterioVenda = strCriterioVenda.Replace("lv.data <=", "lv.data =");
                // Financial total sums valorliq of tipo 3 rows. The sale total on the next line
                // sums total minus desconto of tipo 1 rows. Both are rounded to 2 decimals.
                decTotalFin = Util.Moeda(Convert.ToDecimal(EvneNex.DB.DBHelper.LerNome(tabelaLogFin, strCriterioVenda + " and lv.tipo = 3", "sum(lv.valorliq)", "N", "vlrLiquido", "", null)), 2);
                decTotalVenda = Util.Moeda(Convert.ToDecimal(EvneNex.DB.DBHelper.LerNome(tabelaLogVenda, strCriterioVenda + " and lv.tipo = 1", "sum(lv.total - lv.desconto)", "N", "vlrLiquido", "", null)), 2);
                if (decTotalVenda <= 0)
                {
                    return false;
                }
                // Example: fin 100.00 and sale 100.05 give -0.05, which becomes 0.05 after the
                // sign flip and returns true. A gap of 0.01 returns false.
                rsVlrTotal = decTotalFin - decTotalVenda;

                if (rsVlrTotal < 0)
                {
                    rsVlrTotal = rsVlrTotal * -1;
                }

                if (rsVlrTotal <= Convert.ToDecimal(0.02))
                {
                    bResultado = false;
                }
                else
                {
                    bResultado = true;
                }
                return bResultado;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao Validar LogVenda X LogFin - " + ex.Message + " - " + ex.StackTrace + " ", "clsRecriar", "ValidaLogVendaLogFin", false, false, false, false, TipoLog.WSlinear);
                return false;
            }
        }

        private void Detalhamento_Frete(ref decimal cVFRETE, System.Xml.XmlTextWriter writer, DataRow rsProd)
        {
            if (Convert.ToDecimal(rsProd["frete"]) > 0)
            {
                writer.WriteElementString("vFrete", EvneNex.DB.DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["frete"]), 2).ToString()));
                cVFRETE = cVFRETE + Convert.ToDecimal(rsProd["frete"]);
            }
        }

        /// <summary>
        /// Produces the final XML for a sale, saves it at PathFile and returns it as a string. With
        /// a protocol string, the file at NomeArqRec is signed, validated and wrapped with the
        /// protocol. With an empty protocol string, the file is only adjusted and then moved to
        /// PathFile. Exceptions are logged and rethrown.
        /// </summary>
        private string ProtocolarAssinarXML(string sLoja, string sVersaoLayout, string PathFile, string Str_xmlProt, System.Xml.XmlDocument XmlDoc, Empresa clsEmp, string NomeArqRec, ref string sAux)
        {
            Util.CriarLog($"Protococlando e assinando XML: ({sLoja}, {sVersaoLayout}, {PathFile}, {Str_xmlProt}, {XmlDoc}, {clsEmp}, {NomeArqRec}, ref {sAux})", "clsRecriar", "ProtocolarAssinarXML", false, false, false, false, TipoLog.WSlinear);
            try
            {
                string strXML;
                // A non-empty Str_xmlProt selects the signing path. Its text is appended inside
                // nfeProc after the signed document.
                if (!string.IsNullOrEmpty(Str_xmlProt))
                {
                    string strErro = "";
                    string strResult = "";
                    XmlDoc.Load(NomeArqRec);
                    // The SEFAZ service is built with the environment type read from the
                    // PDV_NFCE_TIPO_AMBIENTE parameter for the company code, plus the NFC-e model
                    // code.
                    VelleTo.clsNFCe NFCe = new VelleTo.clsNFCe(new EvneNex.Services.SefazService(
                            Convert.ToInt16(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_TIPO_AMBIENTE", true, int.Parse(clsEmp.Emp_Codigo))), (int)CodigoModelo.NFCe
                        ));

                    // AssinarValidar returns the signed XML through strResult, which then replaces
                    // the document loaded from NomeArqRec.
                    NFCe.AssinarValidar(XmlDoc.InnerXml, ref strErro, ref strResult, clsEmp, true, false);
                    XmlDoc.LoadXml(strResult);

                    // Wraps the signed document and the protocol in an nfeProc root carrying
                    // sVersaoLayout. The protocol's XML declaration is removed first, because a
                    // declaration cannot appear in the middle of a document.
                    XmlDoc.LoadXml("<nfeProc versao=\"" + sVersaoLayout + "\">" + XmlDoc.InnerXml + Util.RemoveXMLDefinition(Str_xmlProt) + "</nfeProc>");

                    strXML = XmlDoc.InnerXml;
                    // The responsible-technician step runs only when PDV_NFCE_NF_E_RESP_TECNICO is
                    // above zero for the store. The lookup uses the company's UF.
                    if (Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(sLoja))) > 0)
                    {
                        NFCe_XML.clsInfRespTecnico clsrtc = NFCe_XML.clsInfRespTecnico.LocalizarRegistro(clsEmp.UF.ToString());
                        clsrtc.AnalisarXML(strXML, Convert.ToInt32(sLoja));
                    }
                    // AplicarRTC_Autorizacao can rewrite strXML through ref, so the document is
                    // reloaded from strXML before saving.
                    clsRecriarRTC.AplicarRTC_Autorizacao(ref strXML, null, clsEmp, null, null);
                    XmlDoc.LoadXml(strXML);
                    Util.SalvarXML(XmlDoc.InnerXml, PathFile);

                }
                else
                {
                    // No protocol: the received file is reworked in place and then moved to its
                    // final path.
                    XmlDoc.Load(NomeArqRec);
                    strXML = XmlDoc.InnerXml;
                    if (Convert.ToInt32(EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_NF_E_RESP_TECNICO", true, Convert.ToInt32(sLoja))) > 0)
                    {
                        NFCe_XML.clsInfRespTecnico clsrtc = NFCe_XML.clsInfRespTecnico.LocalizarRegistro(clsEmp.UF.ToString());
                        sAux = clsrtc.AnalisarXML(strXML, Convert.ToInt32(sLoja));

                        // A non-empty result from AnalisarXML replaces the XML and also stays in
                        // sAux for the caller. An empty result leaves the XML unchanged.
                        if (!string.IsNullOrEmpty(sAux))
                        {
                            strXML = sAux;
                        }
                    }
                    clsRecriarRTC.AplicarRTC_Autorizacao(ref strXML, null, clsEmp, null, null);
                    XmlDoc.LoadXml(strXML);
                    Util.SalvarXML(XmlDoc.InnerXml, NomeArqRec);

                    //Aguarda 800 ms
                    System.Threading.Thread.Sleep(800);
                    // File.Move throws if PathFile already exists or NomeArqRec is missing. The
                    // catch below logs the error and rethrows it.
                    File.Move(NomeArqRec, PathFile);
                }
                return strXML;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao protocolar e assinar xml: " + ex.Message + " " + ex.StackTrace, "clsRecriar", "ProtocolarAssinarXML", false, false, false, false, TipoLog.WSlinear);
                throw;
            }
        }

        /// <summary>
        /// Maps a wslinear file row to the tpEmis digit: 1 for normal emission, 9 for contingency,
        /// or the digit already stored at index 34 of the 44-digit access key. tipo_arq or
        /// status_arq equal to "3" always gives 1. Statuses 0, 9 and unknown values give 9.
        /// Statuses 1, 2 and 4 reuse the key digit. Status 5 reuses the key digit only when WsCstat
        /// is "204".
        /// </summary>
        private int RetornarTipoEmissao(DataRow rs)
        {
            try
            {
                int iTPEmiss = 0;
                if (rs["tipo_arq"].ToString() == "3" || rs["status_arq"].ToString() == "3")
                {
                    iTPEmiss = 1;
                }
                else
                {
                    switch (rs["status_arq"].ToString())
                    {
                        case "0":
                            iTPEmiss = 9;
                            break;
                        case "1":
                            // Substring(34, 1) is the emission-type position of the access key. A
                            // key shorter than 35 characters throws ArgumentOutOfRangeException,
                            // which is rethrown.
                            iTPEmiss = Convert.ToInt16(rs["chaveNFe"].ToString().Substring(34, 1));
                            break;
                        case "2":
                            iTPEmiss = Convert.ToInt16(rs["chaveNFe"].ToString().Substring(34, 1));
                            break;
                        case "4":
                            iTPEmiss = Convert.ToInt16(rs["chaveNFe"].ToString().Substring(34, 1));
                            break;
                        case "5":
                            if (rs["WsCstat"].ToString() == "204")
                            {
                                iTPEmiss = Convert.ToInt16(rs["chavenfe"].ToString().Substring(34, 1));
                            }
                            else
                            {
                                iTPEmiss = 9;
                            }
                            break;
                        case "9":
                            iTPEmiss = 9;
                            break;
                        case "3":
                            iTPEmiss = 1;
                            break;
                        default:
                            iTPEmiss = 9;
                            break;
                    }
                }
                return iTPEmiss;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a query for the first sale-log row matching this sale's till, date range and
        /// cupom. The same month-year table naming is used as in ValidaLogVendaLogFin. The WHERE
        /// part is also returned alone in sCriterio, with the lv alias, for use against another
        /// query.
        /// </summary>
        private bool Filtros_LogVenda(string sLoja, string strDataIni, string strDataFim, out string csql, out string sCriterio, DataRow rs)
        {
            try
            {
                csql = "select lv.data,lv.hora from log" + sLoja.PadLeft(3, '0') + "venda" + Convert.ToDateTime(rs["data"]).ToString("MM") +
                                Convert.ToDateTime(rs["data"]).ToString("yy") + " lv ";
                // Till is padded to 3 digits and cupom to 6, so till 4 and RV 123 become '004' and
                // '000123'. Dates are written as yyyy-MM-dd and the range includes both ends.
                sCriterio = "where lv.caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and lv.data between '" + Convert.ToDateTime(strDataIni).ToString("yyyy-MM-dd")
                                + "' and '" + Convert.ToDateTime(strDataFim).ToString("yyyy-MM-dd") + "' and lv.cupom = '" + rs["rv"].ToString().PadLeft(6, '0') + "'";
                csql += sCriterio + " limit 1";
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// When contingency emission (9) is required but the key still has 1 at the emission
        /// position, the key is rebuilt as a contingency key. The new key is then saved in the
        /// wslinear file table and the cfe log table, and the file path is renamed to match. Any
        /// other combination leaves everything unchanged. The method always returns true or throws.
        /// </summary>
        private bool VerificarChaveAcesso(ref string chv_nfce, string sLoja, string sDataInicio, ref string PathFile, ref string csql, DataRow rs, int iTPEmiss)
        {
            try
            {
                if (iTPEmiss == 9 && chv_nfce.Substring(34, 1) == "1")
                {
                    // Keeps the first 34 digits, puts 9 at index 34, and keeps the 8 digits after
                    // it. That gives 43 characters; the old check digit is dropped and
                    // Util.Calcula_DV appends a new one, restoring the 44-character length.
                    chv_nfce = chv_nfce.Substring(0, 34) + "9" + chv_nfce.Substring(35, 8);
                    chv_nfce = chv_nfce + Util.Calcula_DV(chv_nfce).ToString();
                    // The wslinear table uses month then year of sDataInicio. The cfe log table
                    // below uses year then month of the same date.
                    csql = "update wslinear" + Convert.ToDateTime(sDataInicio).ToString("MM") + Convert.ToDateTime(sDataInicio).ToString("yy") + "_arqs ";
                    csql += "set chaveNFe = '" + chv_nfce + "' where loja = " + rs["loja"].ToString() +
                            " and caixa = " + rs["caixa"].ToString() + " and data = '" + Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") +
                            "' and num_nfce = " + rs["num_nfce"].ToString() + " and rv = " + rs["rv"].ToString() + " and serie = " + rs["serie"].ToString();
                    BaseModel.ExecutaQuery(csql, true, true);

                    csql = "update log" + sLoja.PadLeft(3, '0') + "cfe" + Convert.ToDateTime(sDataInicio).ToString("yy") +
                        Convert.ToDateTime(sDataInicio).ToString("MM") + " ";
                    csql += "set chv_cfe = '" + chv_nfce + "' where caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and dt_doc = '" +
                            Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "' and num_cfe = '" + rs["num_nfce"].ToString() +
                            "' and rv = '" + rs["rv"].ToString().PadLeft(6, '0') + "' and serie = " + rs["serie"].ToString();
                    BaseModel.ExecutaQuery(csql, true, true);

                    // PathFile still holds the old key taken from rs, so swapping it keeps the
                    // saved file name in line with the updated key.
                    PathFile = PathFile.Replace(rs["chaveNFe"].ToString(), chv_nfce);
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes infAdic with an optional FCP note for the tax authority and a free-text infCpl
        /// built in sAux. Parts of infCpl are separated by "|": sale date, time, RV, till and
        /// operator, then change, subtotal discount, customer identification and the approximate
        /// tax totals.
        /// </summary>
        private bool InformacaoAdicional(string sCaixa, decimal cVPROD, decimal ValorTribIBPT, decimal ValorTribEst, decimal ValorTribMun, decimal cVNF, decimal cVFCP, decimal vTroco, decimal vDescSub, string DataRVMov, string HoraRVMov, string sNomeOperador, clsDadosDest clsDest, string sRV, System.Xml.XmlTextWriter writer, ref string sAux)
        {
            try
            {
                writer.WriteStartElement("infAdic");
                if (cVFCP > 0)
                {
                    writer.WriteElementString("infAdFisco", "Fundo Combate a Pobreza(FCP): R$ " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(cVFCP, 2).ToString()));
                }

                // The date prints as dd/MM/yy and the time as HH:mm. A null sRV or sCaixa adds
                // nothing because of the ?. operator.
                sAux = Convert.ToDateTime(DataRVMov).ToString("dd/MM/yy") + " " + Convert.ToDateTime(HoraRVMov).ToString("HH:mm") + " - RV: " + sRV?.PadLeft(6, '0') + " - PDV: " + sCaixa?.PadLeft(3, '0') + " - OPR: " + sNomeOperador;
                if (vTroco > 0)
                {
                    // Amount received is the NF total plus change. For example, an NF total of
                    // 55.50 and change of 4.50 print 60.00.
                    sAux += " |Valor Recebimento: R$" + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(cVNF + vTroco, 2).ToString());
                    sAux += " |Valor do Troco: R$" + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(vTroco, 2).ToString());
                }

                if (vDescSub > 0)
                {
                    sAux += " |Desconto SubTotal: R$" + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(vDescSub, 2).ToString());
                }

                if (!string.IsNullOrEmpty(clsDest.sCPFCNPJ))
                {
                    sAux += "|** Dados Identif. Cliente: **|NOME  : " + clsDest.sNomeRazao;
                    // An 11-digit document is labelled CPF; any other length is labelled CNPJ.
                    if (clsDest.sCPFCNPJ.Length == 11)
                    {
                        sAux += "|CPF  : " + clsDest.sCPFCNPJ;
                    }
                    else
                    {
                        sAux += "|CNPJ  : " + clsDest.sCPFCNPJ;
                    }

                    sAux += "|ENDER.: " + clsDest.sLogradouro + "|BAIRRO: " + clsDest.sBairro + "|MUN: " + clsDest.sNomeMunic +
                                        "|CEP: " + clsDest.sCEP;
                    if (!string.IsNullOrEmpty(clsDest.sObservacao.ToString()))
                    {
                        sAux += "|OBSERVACAO NF: " + clsDest.sObservacao;
                    }
                }

                if (ValorTribIBPT + ValorTribEst + ValorTribMun > 0)
                {
                    // Percentage is 100 / cVPROD times the tax sum: products of 200.00 with 30.00
                    // in taxes give 15.00%. A zero cVPROD with positive taxes throws
                    // DivideByZeroException, which is rethrown.
                    sAux += "|Valor Total Aprox. dos Tributos:R$ " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(ValorTribIBPT + ValorTribEst + ValorTribMun, 2).ToString()) +
                        "(" + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(100 / cVPROD * (ValorTribIBPT + ValorTribEst + ValorTribMun), 2).ToString()) + "%)";
                    sAux += "|Federais: R$ " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(ValorTribIBPT, 2).ToString()) +
                        " Estaduais: R$ " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(ValorTribEst, 2).ToString()) +
                        " Municipais: R$ " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(ValorTribMun, 2).ToString()) + "|Fonte: IBPT";
                }

                writer.WriteStartElement("infCpl");
                // Written as CDATA after trimming, with line breaks turned into spaces, so the
                // text stays on one line.
                writer.WriteCData(sAux.Trim().Replace(Environment.NewLine, " "));
                writer.WriteEndElement();
                // Closes infAdic, then two more elements the caller opened earlier. Close then
                // ends the writer, so no further elements can be written after this call.
                writer.WriteEndElement();
                writer.WriteEndElement();
                writer.WriteEndElement();
                writer.Close();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes the payment section. Whatever the value of sVersaoLayout, the work is done by
        /// Pagamento_Layout400, passing along the running totals and the optional divergence.
        /// </summary>
        private bool Pagamento(string sVersaoLayout, ref string tmp, ref string sIndPag, DataTable dtTmp, ref DataRow rsTef, DataRow rsTmp, ref string csql, ref string sCriterio, DataRow rs, decimal cVNF, ref decimal vTroco, ref decimal vDescSub, ref decimal cTotalPag, ref decimal VPagamento, System.Xml.XmlTextWriter writer, ref DataTable dtTef, decimal VlrDivergencia = 0)
        {
            try
            {
                if (sVersaoLayout == "4.00")
                {
                    Pagamento_Layout400(ref tmp, ref sIndPag, dtTmp, ref rsTef, rsTmp, ref csql, ref sCriterio, rs, cVNF, ref vTroco, ref vDescSub, writer, ref dtTef, ref cTotalPag, VlrDivergencia);
                }
                else
                {
                    Pagamento_Layout400(ref tmp, ref sIndPag, dtTmp, ref rsTef, rsTmp, ref csql, ref sCriterio, rs, cVNF, ref vTroco, ref vDescSub, writer, ref dtTef, ref cTotalPag, VlrDivergencia);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes one pag element per financial row. The code comes from the row's finalizadora and
        /// is swapped for 99 when empty, or when it is 90 while rsTmp has a positive valorliq. TEF
        /// lookup and card data come from the helpers below.
        /// </summary>
        private bool Pagamento_Layout310(ref string tmp, DataTable dtTmp, ref DataRow rsTef, DataRow rsTmp, ref string csql, ref string sCriterio, DataRow rs, ref decimal vTroco, ref decimal vDescSub, ref decimal VPagamento, System.Xml.XmlTextWriter writer, ref DataTable dtTef)
        {
            try
            {
                foreach (DataRow rsTemp in dtTmp.Rows)
                {
                    tmp = EvneNex.DB.DBHelper.LerNome("finalizadoras", "codigo = " + rsTemp["codigo"].ToString(), "codMPSATNFCe", "C", "", "", null).ToString();
                    if (tmp == "" || (tmp == "90" && Convert.ToDecimal(rsTmp["valorliq"]) > 0))
                    {
                        tmp = "99";
                    }

                    dtTef = null;
                    Pagamento_LogTef(ref tmp, ref rsTef, ref csql, ref sCriterio, rs, ref dtTef, rsTemp);
                    writer.WriteStartElement("pag");
                    vTroco += Convert.ToDecimal(rsTmp["troco"]);
                    vDescSub += Convert.ToDecimal(rsTmp["desconto"]);
                    // Change accumulates across rows in vTroco, so each vPag is the row's valorliq
                    // plus all change counted so far.
                    VPagamento = Convert.ToDecimal(rsTmp["valorliq"]);
                    if (vTroco > 0)
                    {
                        VPagamento += vTroco;
                    }

                    writer.WriteElementString("tPag", tmp.PadLeft(2, '0'));
                    writer.WriteElementString("vPag", EvneNex.DB.DBHelper.gvgpt(Util.Moeda(VPagamento, 2).ToString()));
                    Pagamento_Cartao(tmp, rsTef, writer);
                    writer.WriteEndElement();
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// For codes 3 and 4 only, looks up the TEF record for the same store, cupom, till, date
        /// and value in the logtef table for that year and month. If no row matches, or the lookup
        /// throws, the code falls back to 99.
        /// </summary>
        private bool Pagamento_LogTef(ref string tmp, ref DataRow rsTef, ref string csql, ref string sCriterio, DataRow rs, ref DataTable dtTef, DataRow rsTemp)
        {
            try
            {
                if (tmp == "3" || tmp == "4")
                {
                    try
                    {
                        sCriterio = "where cast(lt.empresa AS SIGNED) = " + rsTemp["loja"] +
                                    " and cast(lt.cupom AS SIGNED) = " + rsTemp["cupom"] + " and lt.caixa = '" + rsTemp["caixa"].ToString().PadLeft(3, '0') + "' AND lt.emissao = '" +
                                    Convert.ToDateTime(rsTemp["data"]).ToString("yyyy-MM-dd") + "'";
                        sCriterio += " AND lt.valor = " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsTemp["valor"]), 2).ToString());
                        csql = "select lt.nsusitef, lt.bandeira, lt.autorizadora, lt.cod_estabelecimento from logtef" + Convert.ToDateTime(rs["data"]).ToString("yy") + Convert.ToDateTime(rs["data"]).ToString("MM") + " lt ";
                        csql += sCriterio;
                        dtTef = BaseModel.ExecutaQueryDT(csql);
                        if (dtTef.Rows.Count == 0)
                        {
                            tmp = "99";
                        }
                        else
                        {
                            // When several TEF rows match, only the last one is kept in rsTef.
                            foreach (DataRow rsTemp2 in dtTef.Rows)
                            {
                                rsTef = rsTemp2;
                            }
                        }
                    }
                    catch (Exception)
                    {
                        tmp = "99";
                    }
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Codes 17, 3 and 4 get a card group with tpIntegra 2; other codes write nothing.
        /// </summary>
        private bool Pagamento_Cartao(string tmp, DataRow rsTef, System.Xml.XmlTextWriter writer)
        {
            try
            {
                if (tmp == "17" || tmp == "3" || tmp == "4")
                {
                    writer.WriteStartElement("card");
                    writer.WriteElementString("tpIntegra", "2");
                    writer.WriteEndElement();
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes a single pag element with one detPag per financial row. It adds every vPag into
        /// cTotalPag and adds change and subtotal discounts into the ref totals. Overpayment is
        /// reported as vTroco.
        /// </summary>
        private bool Pagamento_Layout400(ref string tmp, ref string sIndPag, DataTable dtTmp, ref DataRow rsTef, DataRow rsTmp, ref string csql, ref string sCriterio, DataRow rs, decimal cVNF, ref decimal vTroco, ref decimal vDescSub, System.Xml.XmlTextWriter writer, ref DataTable dtTef, ref decimal cTotalPag, decimal vlrDivergencia = 0)
        {
            decimal cVPag = new decimal();
            string tmpDesc = "";
            try
            {
                writer.WriteStartElement("pag");
                // Totals are reset here. tmp is cleared only once before the loop, so a row whose
                // finalizadora query returns nothing keeps the previous row's code and skips the
                // fallback lookup.
                cTotalPag = 0;
                tmp = "";
                foreach (DataRow rsTemp in dtTmp.Rows)
                {
                    // Reads indPag, the payment code and the payment description of the row's
                    // finalizadora. If several rows come back, the last one's values are kept.
                    foreach (DataRow rsTemp3 in BaseModel.ExecutaQueryDT("select indpag, codMPSATNFCe, descricao_meio_pagamento as descpag from finalizadoras where codigo = " + rsTemp["codigo"].ToString()).Rows)
                    {
                        Util.CriarLog("Meio de pagamento identificado para finalizadora código(" + rsTemp["codigo"].ToString() + "): " + tmp, "clsRecriar", "Pagamento_Layout400", false, false, false, false, TipoLog.WSlinear);
                        tmp = rsTemp3["codMPSATNFCe"].ToString();
                        sIndPag = rsTemp3["indpag"].ToString();
                        tmpDesc = Convert.ToString(Util.VerficaNulo(rsTemp3["descpag"].ToString(), "C"));
                    }

                    if (tmp.Trim() == "")
                    {
                        Util.CriarLog("Meio de pagamento inválido: " + tmp, "clsRecriar", "Pagamento_Layout400", false, false, false, false, TipoLog.WSlinear);
                        tmp = EvneNex.DB.DBHelper.LerNome("finalizadoras", "codigo = " + rsTemp["codigo"].ToString(), "codMPSATNFCe", "C", "", "", null).ToString();
                        sIndPag = EvneNex.DB.DBHelper.LerNome("finalizadoras", "codigo = " + rsTemp["codigo"].ToString(), "indpag", "C", "", "", null).ToString();
                    }

                    // An empty indPag defaults to 0.
                    if (sIndPag == "") sIndPag = "0";

                    rsTef = null;
                    // Code 99 is used when no code was found, or when the code is 90 and rsTmp has
                    // a positive valorliq.
                    if (tmp == "" || ((tmp == "90") && Convert.ToDecimal(rsTmp["valorliq"]) > 0))
                    {
                        tmp = "99";
                    }

                    // For codes 3 and 4, the TEF record is searched the same way as in
                    // Pagamento_LogTef, but the till is not padded. Here a failed or empty lookup
                    // keeps the code and only leaves rsTef null.
                    if (tmp == "3" || tmp == "4")
                    {
                        try
                        {
                            sCriterio = "where cast(lt.empresa AS SIGNED) = " + rsTemp["loja"] +
                                        " and cast(lt.cupom AS SIGNED) = " + rsTemp["cupom"] + " and lt.caixa = " + rsTemp["caixa"] + " AND lt.emissao = '" +
                                        Convert.ToDateTime(rsTemp["data"]).ToString("yyyy-MM-dd") + "'";
                            sCriterio += " AND lt.valor = " + EvneNex.DB.DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsTemp["valor"]), 2).ToString());
                            csql = "select lt.nsusitef, lt.bandeira, lt.autorizadora, lt.cod_estabelecimento from logtef" + Convert.ToDateTime(rs["data"]).ToString("yy") + Convert.ToDateTime(rs["data"]).ToString("MM") + " lt ";
                            csql += sCriterio;
                            dtTef = BaseModel.ExecutaQueryDT(csql);
                            if (dtTef.Rows.Count != 0)
                            {
                                foreach (DataRow rsTemp2 in dtTef.Rows)
                                {
                                    rsTef = rsTemp2;
                                }
                            }
                        }
                        catch (Exception)
                        {
                        }
                    }

                    writer.WriteStartElement("detPag");
                    writer.WriteElementString("indPag", sIndPag);
                    writer.WriteElementString("tPag", tmp.PadLeft(2, '0'));
                    // xPag is written only with code 99 and a non-empty description from the
                    // finalizadora.
                    if (tmp == "99" && tmpDesc != "")
                    {
                        writer.WriteElementString("xPag", tmpDesc);
                    }

                    // The divergence goes only into the first detPag and is zeroed right after. A
                    // 0.03 divergence on a first row of 50.00 gives vPag 50.03, and later rows are
                    // unaffected.
                    cVPag = Convert.ToDecimal(rsTemp["valorliq"]) + vlrDivergencia;
                    vlrDivergencia = 0;
                    writer.WriteElementString("vPag", EvneNex.DB.DBHelper.gvgpt(Util.Moeda(cVPag, 2).ToString()));
                    cTotalPag += cVPag;
                    // troco is read through ToString, so a DBNull value makes Convert.ToDecimal
                    // throw, and the exception is rethrown.
                    vTroco += Convert.ToDecimal(rsTemp["troco"].ToString());
                    vDescSub += Convert.ToDecimal(rsTemp["desconto"]);
                    switch (tmp)
                    {
                        case "17":
                        case "3":
                        case "4":
                            writer.WriteStartElement("card");
                            //escreve encadeamento com a operadora de cartão de credito e/ou debito *recomenda-se enviar
                            writer.WriteElementString("tpIntegra", "2");
                            writer.WriteEndElement();
                            break;
                    }

                    writer.WriteEndElement();
                }

                // Overpayment replaces the accumulated change: payments of 60.00 on an NF of 55.50
                // set vTroco to 4.50, written after all detPag elements.
                if (cTotalPag > cVNF)
                {
                    vTroco = Util.Moeda(cTotalPag - cVNF, 2);
                    string cVTroco = Util.gVgPt(vTroco.ToString(), false).ToString();
                    writer.WriteElementString("vTroco", cVTroco);
                }

                writer.WriteEndElement();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds the query for a sale's financial rows, ordered by finalizadora code. The table is
        /// log, the 3-digit store code, fin, then year and month. Till and cupom are padded to 3
        /// and 6 digits, and the date comes from DataRVMov.
        /// </summary>
        private bool Filtros_Pagamento(string sLoja, out string csql, out string sCriterio, DataRow rs, string DataRVMov)
        {
            try
            {
                sCriterio = "where lf.empresa = " + sLoja + " and lf.caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and lf.data = '" + Convert.ToDateTime(DataRVMov).ToString("yyyy-MM-dd") + "' and lf.cupom = '" + rs["rv"].ToString().PadLeft(6, '0') + "'";
                csql = "select lf.data, lf.cupom ,lf.caixa, lf.loja, lf.codigo, lf.descricao, lf.valor, lf.troco, lf.valorliq, lf.desconto, lf.totdesc ";
                csql += "from log" + sLoja.PadLeft(3, '0') + "fin" + Convert.ToDateTime(rs["data"]).ToString("yy") + Convert.ToDateTime(rs["data"]).ToString("MM") + " lf ";
                csql += sCriterio;
                csql += " order by lf.codigo asc";
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes transp. Home delivery gives modFrete 2 with the emitting company listed as the
        /// carrier, using its CNPJ, name, IE, address, city and UF. Otherwise only modFrete 9 is
        /// written.
        /// </summary>
        private bool Transportadora(System.Xml.XmlTextWriter writer, Empresa clsEmp, bool bEntregaDomicilio)
        {
            try
            {
                writer.WriteStartElement("transp");
                if (bEntregaDomicilio)
                {
                    writer.WriteElementString("modFrete", "2");

                    writer.WriteStartElement("transporta");
                    writer.WriteElementString("CNPJ", clsEmp.CNPJ.ToString());
                    writer.WriteElementString("xNome", clsEmp.emp_razao.ToString());

                    writer.WriteElementString("IE", clsEmp.IE.ToString());
                    // An empty company address is replaced with a fixed placeholder text.
                    if (clsEmp.emp_endereco.ToString() != "")
                    {
                        writer.WriteElementString("xEnder", clsEmp.emp_endereco.ToString());
                    }
                    else
                    {
                        writer.WriteElementString("xEnder", "ENDERECO NAO INFORMADO");
                    }

                    if (!Util.IsNumeric(clsEmp.CidadeIBGE) && Convert.ToDouble(clsEmp.CidadeIBGE) == 0)
                    {
                        writer.WriteElementString("xMun", EvneNex.DB.DBHelper.LerNome("cidades", "cidade = '" + clsEmp.CidadeIBGE.ToString() + "'", "ibge", "C", "", "", null).ToString().Trim());
                    }
                    else
                    {
                        writer.WriteElementString("xMun", clsEmp.CidadeIBGE.ToString());
                    }

                    writer.WriteElementString("UF", clsEmp.UF.ToString());

                    writer.WriteEndElement();
                }
                else
                {
                    writer.WriteElementString("modFrete", "9");
                }
                writer.WriteEndElement();
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
