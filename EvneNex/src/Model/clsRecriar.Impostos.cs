using LinearEstruturaXML;
using MySql.Data.MySqlClient;
using System;
using System.Data;
using System.Linq;
using System.Xml;
using EvneNex.DB;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        private decimal cValorExcIcms;
        /// <summary>
        /// Writes total/ICMSTot from the amounts the item methods have accumulated, and returns vNF
        /// through cVNF. It returns true or throws; it never returns false.
        /// </summary>
        private bool Totalizacao(string sVersaoLayout, decimal cValorDesoneracao, decimal cVPROD, decimal cVDESC, decimal cVACR, decimal ValorTribIBPT, decimal ValorTribEst, decimal ValorTribMun, decimal cVBC, decimal cVICMS, decimal vTotalPIS, decimal vTotalCOFINS, decimal cVFCP, XmlTextWriter writer, ref decimal cVNF, decimal cVFRETE)
        {
            try
            {   //Total da nota
                // Example: 100.00 products − 5.00 discount + 2.00 surcharge + 3.00 freight =
                // 100.00. Desonerated ICMS is reported in vICMSDeson but is not part of this sum.
                cVNF = cVPROD - cVDESC + cVACR + cVFRETE;
                writer.WriteStartElement("total");

                writer.WriteStartElement("ICMSTot");
                writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cVBC, 2).ToString()));
                writer.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(cVICMS, 2).ToString()));
                writer.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(cValorDesoneracao, 2).ToString()));
                // This is an exact string comparison, so any other layout value leaves out vFCP,
                // vFCPST, vFCPSTRet and vIPIDevol.
                if (sVersaoLayout == "4.00")
                    writer.WriteElementString("vFCP", DBHelper.gvgpt(Util.Moeda(cVFCP, 2).ToString()));
                // No ST is calculated here, so these fields are always zero.
                writer.WriteElementString("vBCST", "0");
                writer.WriteElementString("vST", "0");
                if (sVersaoLayout == "4.00")
                {
                    writer.WriteElementString("vFCPST", "0");
                    writer.WriteElementString("vFCPSTRet", "0");
                }
                writer.WriteElementString("vProd", DBHelper.gvgpt(Util.Moeda(cVPROD, 2).ToString()));
                writer.WriteElementString("vFrete", DBHelper.gvgpt(Util.Moeda(cVFRETE, 2).ToString()));
                writer.WriteElementString("vSeg", "0");
                writer.WriteElementString("vDesc", DBHelper.gvgpt(Util.Moeda(cVDESC, 2).ToString()));
                writer.WriteElementString("vII", "0");
                writer.WriteElementString("vIPI", "0");
                if (sVersaoLayout == "4.00")
                    writer.WriteElementString("vIPIDevol", "0");
                writer.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(vTotalPIS, 2).ToString()));
                writer.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(vTotalCOFINS, 2).ToString()));
                // Surcharges are written as vOutro.
                writer.WriteElementString("vOutro", DBHelper.gvgpt(Util.Moeda(cVACR, 2).ToString()));
                writer.WriteElementString("vNF", DBHelper.gvgpt(Util.Moeda(cVNF, 2).ToString()));
                // Sum of the three IBPT running totals.
                writer.WriteElementString("vTotTrib", DBHelper.gvgpt(Util.Moeda(ValorTribIBPT + ValorTribEst + ValorTribMun, 2).ToString()));

                writer.WriteEndElement();//ICMSTot
                writer.WriteEndElement();//total
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes the PIS and COFINS groups for one item and adds to their totals by reference. It
        /// returns true or throws.
        /// </summary>
        private bool Detalhamento_Imposto_PISCOFINS(ref decimal cTemp, ref decimal vTotalPIS, ref decimal vTotalCOFINS, decimal cQtde, decimal cPrunit, XmlTextWriter writer, DataRow rsProd, ref int iCSTPisCofins, decimal cValorExcIcms, string sLoja, string strCFOP)
        {
            try
            {

                //pis
                if (DBHelper.LerParametro("PDV_NFCE_GERAR_PIS_COFINS", true, 9999) == "1" && rsProd["es1_cstpis"] != null && rsProd["es1_cstpis"].ToString() != "")
                {
                    // Defaults to tomorrow, so the test dataEnvio <= today fails. The PIS/COFINS
                    // base is then reduced only when the empresa_grupo row for sLoja has a
                    // retroativo date on or before today.
                    DateTime dataEnvio = DateTime.Now.AddDays(1);
                    string strRetroativo = DBHelper.LerNome("empresa_grupo", "codigo = '" + MySqlHelper.EscapeString(sLoja ?? "") + "'", "retroativo", "C", "", "", null );
                    if (strRetroativo != "")
                    {
                        // DateTime.Parse reads the stored text with the current culture and throws
                        // on text it cannot read. That exception leaves through the rethrow below.
                        dataEnvio = DateTime.Parse(strRetroativo);
                    }
                    // "01" converts to 1, and PadLeft turns it back into "01". A non-numeric CST
                    // throws here.
                    iCSTPisCofins = Convert.ToInt32(rsProd["es1_cstpis"]);

                    #region Verificar o CST de PIS antes de Gravar o XML
                    // A CST not listed below writes no PIS group at all.
                    switch (iCSTPisCofins)
                    {
                        case 1://01 - Operação Tributável com Alíquota Básica 
                        case 2://PRODUTO TRIBUTADO (ALIQ.DIFERENCIADA)
                            writer.WriteStartElement("PIS");
                            // Example: 10.00 × 2 − 1.00 discount + 0.50 surcharge + 0.50 freight =
                            // 20.00. With tab_valor 1.65, vPIS = 20.00 × 1.65 / 100 = 0.33.
                            cTemp = Util.Moeda(cPrunit * cQtde - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                            writer.WriteStartElement("PISAliq");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            // A formatted date is never empty, so the first test always passes and
                            // the deciding test is dataEnvio <= today. A retroactive date equal to
                            // today passes, because a parsed date alone has midnight as its time.
                            if (!string.IsNullOrEmpty(dataEnvio.Date.ToString("yyyy-MM-dd")) && Util.IsDate(dataEnvio.Date.ToString("yyyy-MM-dd")) && dataEnvio <= DateTime.Now.Date)
                            {
                                if (Convert.ToInt16(DBHelper.LerNome("cgh", "cgh_cf = '" + MySqlHelper.EscapeString(strCFOP ?? "") + "'", "cgh_exclusaoicms", "N", "", "", null )) == 1)//PIS na NFCe
                                    writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp - cValorExcIcms, 2).ToString()));
                                else
                                {
                                    writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                                }
                            }
                            else
                            {
                                writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                            }
                            writer.WriteElementString("pPIS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["tab_valor"]), 2).ToString()));
                            writer.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_valor"]) / 100), 2).ToString()));
                            // Adds the same two-place value that is written to vPIS, so the total
                            // equals the sum of the item vPIS values.
                            vTotalPIS = vTotalPIS + Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_valor"]) / 100), 2);
                            writer.WriteEndElement();
                            writer.WriteEndElement();//PIS
                            break;
                        case 3://03 - Operação Tributável por Unidade de Medida de 1,65%
                            writer.WriteStartElement("PIS");
                            cTemp = Util.Moeda(cQtde, 2);
                            writer.WriteStartElement("PISQtde");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteElementString("qBCProd", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                            writer.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["tab_valor"]), 2).ToString()));
                            writer.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_valor"]) / 100), 2).ToString()));
                            vTotalPIS = vTotalPIS + Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_valor"]) / 100), 2);
                            writer.WriteEndElement();
                            writer.WriteEndElement();//PIS
                            break;

                        // These codes write only the CST, with no value, and vTotalPIS does not
                        // change.
                        case 4: // ALIQUOTA ZERO
                        case 5: // ISENTA
                        case 6://PRODUTO NÃO TRIBUTADO
                        case 7: //SEM INCIDENCIA
                        case 8://PRODUTO TRIBUTADO (SUSPENSÃO), SOMENTE ZERA PIS NA NOTA, NÃO AFETA O MOVIMENTO
                        case 9:
                            writer.WriteStartElement("PIS");
                            writer.WriteStartElement("PISNT");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteEndElement();
                            writer.WriteEndElement();//PIS
                            break;
                        case 49://49 - Outras Operações de Saída
                        case 50://50 - Operação com Direito a Crédito - Vinculada Exclusiva ao Mercado Interno
                        case 51://51 - Operação com Direito a Crédito - Vinculada Exclusivamente à Receita Não Tributada no Mercado Interno
                        case 52://52 - Operação com Direito a Crédito - Vinculada Exclusivamente à Exportação
                        case 53://53 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno
                        case 54://54 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas no Mercado Interno e de Exportação
                        case 55://55 - Operação com Direito a Crédito - Vinculada a Receitas Não-Tributadas no Mercado Interno e de Exportação
                        case 56://56 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno e de Exportação
                        case 60://60 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita Tributada no Mercado Interno
                        case 61://61 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita Não-Tributada no Mercado Interno
                        case 62://62 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita de Exportação
                        case 63://63 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno
                        case 64://64 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas no Mercado Interno e de Exportação
                        case 65://65 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Não-Tributadas no Mercado Interno e de Exportação
                        case 66://66 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno e de Exportação
                        case 67://67 - Crédito Presumido - Outras Operações
                        case 70://70 - Operação de Aquisição sem Direito a Crédito
                        case 71://71 - Operação de Aquisição com Isenção
                        case 72://72 - Operação de Aquisição com Suspensão
                        case 73://73 - Operação de Aquisição a Alíquota Zero
                        case 74://74 - Operação de Aquisição sem Incidência da Contribuição
                        case 75://75 - Operação de Aquisição por Substituição Tributária
                        case 98://98 - Outras Operações de Entrada
                        case 99://99 - Outras Operações
                            // Writes zero quantity, rate and value, and vTotalPIS does not change.
                            writer.WriteStartElement("PIS");
                            writer.WriteStartElement("PISOutr");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteElementString("qBCProd", "0");
                            writer.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                            writer.WriteElementString("vPIS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                            writer.WriteEndElement();
                            writer.WriteEndElement();//PIS
                            break;
                        default:
                            break;
                    }
                    #endregion

                    #region COFINS
                    // COFINS is chosen by the same CST read from es1_cstpis. Only the rate column
                    // differs: tab_cofins instead of tab_valor.
                    switch (iCSTPisCofins)
                    {
                        case 1://01 - Operação Tributável com Alíquota Básica 
                        case 2://PRODUTO TRIBUTADO (ALIQ.DIFERENCIADA)
                            writer.WriteStartElement("COFINS");
                            cTemp = Util.Moeda(cPrunit * cQtde - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                            writer.WriteStartElement("COFINSAliq");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            if (!string.IsNullOrEmpty(dataEnvio.Date.ToString("yyyy-MM-dd")) && Util.IsDate(dataEnvio.Date.ToString("yyyy-MM-dd")) && dataEnvio <= DateTime.Now.Date)
                            {
                                if (Convert.ToInt16(DBHelper.LerNome("cgh", "cgh_cf = '" + MySqlHelper.EscapeString(strCFOP ?? "") + "'", "cgh_exclusaoicms", "N", "", "", null )) == 1)
                                    writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp - cValorExcIcms, 2).ToString()));
                                else
                                {
                                    writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                                }
                            }
                            else
                            {
                                writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                            }
                            writer.WriteElementString("pCOFINS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["tab_cofins"]), 2).ToString()));
                            writer.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_cofins"]) / 100), 2).ToString()));
                            writer.WriteEndElement();
                            vTotalCOFINS = vTotalCOFINS + Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_cofins"]) / 100), 2);
                            writer.WriteEndElement();//COFINS
                            break;
                        case 3://03 - Operação Tributável por Unidade de Medida de 1,65%
                            writer.WriteStartElement("COFINS");
                            cTemp = Util.Moeda(cQtde, 2);
                            writer.WriteStartElement("COFINSQtde");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteElementString("qBCProd", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                            writer.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["tab_cofins"]), 2).ToString()));
                            writer.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_cofins"]) / 100), 2).ToString()));
                            writer.WriteEndElement();
                            vTotalCOFINS = vTotalCOFINS + Util.Moeda((cTemp * Convert.ToDecimal(rsProd["tab_cofins"]) / 100), 2);
                            writer.WriteEndElement();//COFINS
                            break;
                        case 4: // ALIQUOTA ZERO
                        case 5: // ISENTA
                        case 6://PRODUTO NÃO TRIBUTADO
                        case 7: //SEM INCIDENCIA
                        case 8://PRODUTO TRIBUTADO (SUSPENSÃO), SOMENTE ZERA PIS NA NOTA, NÃO AFETA O MOVIMENTO
                        case 9:
                            writer.WriteStartElement("COFINS");
                            writer.WriteStartElement("COFINSNT");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteEndElement();
                            writer.WriteEndElement();//COFINS
                            break;
                        case 49://49 - Outras Operações de Saída
                        case 50://50 - Operação com Direito a Crédito - Vinculada Exclusiva ao Mercado Interno
                        case 51://51 - Operação com Direito a Crédito - Vinculada Exclusivamente à Receita Não Tributada no Mercado Interno
                        case 52://52 - Operação com Direito a Crédito - Vinculada Exclusivamente à Exportação
                        case 53://53 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno
                        case 54://54 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas no Mercado Interno e de Exportação
                        case 55://55 - Operação com Direito a Crédito - Vinculada a Receitas Não-Tributadas no Mercado Interno e de Exportação
                        case 56://56 - Operação com Direito a Crédito - Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno e de Exportação
                        case 60://60 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita Tributada no Mercado Interno
                        case 61://61 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita Não-Tributada no Mercado Interno
                        case 62://62 - Crédito Presumido - Operação de Aquisição Vinculada Exclusivamente a Receita de Exportação
                        case 63://63 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno
                        case 64://64 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas no Mercado Interno e de Exportação
                        case 65://65 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Não-Tributadas no Mercado Interno e de Exportação
                        case 66://66 - Crédito Presumido - Operação de Aquisição Vinculada a Receitas Tributadas e Não-Tributadas no Mercado Interno e de Exportação
                        case 67://67 - Crédito Presumido - Outras Operações
                        case 70://70 - Operação de Aquisição sem Direito a Crédito
                        case 71://71 - Operação de Aquisição com Isenção
                        case 72://72 - Operação de Aquisição com Suspensão
                        case 73://73 - Operação de Aquisição a Alíquota Zero
                        case 74://74 - Operação de Aquisição sem Incidência da Contribuição
                        case 75://75 - Operação de Aquisição por Substituição Tributária
                        case 98://98 - Outras Operações de Entrada
                        case 99://99 - Outras Operações
                            writer.WriteStartElement("COFINS");
                            writer.WriteStartElement("COFINSOutr");
                            writer.WriteElementString("CST", iCSTPisCofins.ToString().PadLeft(2, '0'));
                            writer.WriteElementString("qBCProd", "0");
                            writer.WriteElementString("vAliqProd", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                            writer.WriteElementString("vCOFINS", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(0), 2).ToString()));
                            writer.WriteEndElement();
                            writer.WriteEndElement();//COFINS
                            break;
                        default:
                            break;
                    }
                    #endregion

                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes the ICMS group for one item, choosing the element by CST or CSOSN, and adds to
        /// the base, ICMS and desoneration totals by reference.
        /// </summary>
        private bool Detalhamento_Imposto_ICMS(string sVersaoLayout, bool bBeneficio, ref decimal cValor_Beneficio, ref decimal cValorDesoneracao, ref decimal cTemp, ref decimal cVBC, ref decimal cVICMS, int iCST, decimal cPrunit, decimal cTotal, decimal ValorAliq, XmlTextWriter writer, DataRow rsProd, decimal cAliqInt, decimal cRedBase, Empresa empresa)
        {
            try
            {
                // Used only for the desoneration gate in CST 20 and in CST 40, 41 and 50.
                bool bIsCEST = false;
                string UF = empresa.UF.ToString();
                bIsCEST = new string[] { "GO", "DF", "SC", "ES", "SP" }.Contains(UF);

                // Opened before the switch, so a CST that matches no case still produces an empty
                // ICMS element.
                writer.WriteStartElement("ICMS");
                // Reset for every item. Only CST 0 and 90 set it below, so any other CST leaves
                // zero here. Detalhamento_Imposto_PISCOFINS receives this amount as a parameter of
                // the same name, so the value it sees belongs to whichever item last ran the ICMS
                // group.
                cValorExcIcms = 0;
                decimal cbaseCalculo = 0, base_calc_bkp = 0;
                // BENEFICIO // 
                if (bBeneficio == true)
                {

                    // Computed for every CST when bBeneficio is set, but only cases 20, 40, 41 and
                    // 50 use it. Before the call, the total is rounded to 3 places and the
                    // reduction to 2.
                    cValor_Beneficio = Util.Valor_Beneficio(iCST.ToString(), Convert.ToDecimal(Util.Moeda(cTotal, 3).ToString()), Convert.ToDecimal(Util.Moeda(cRedBase, 2).ToString()), ValorAliq, Convert.ToInt64(rsProd["codprod"]), Convert.ToInt32(empresa.Emp_Codigo));

                }
                switch (iCST)
                {
                    case 0: // ICMS00 TRIBUTADO INTEGRALMENTE
                    case 90: // Outros
                        // Example: total 50.00 − 5.00 discount + 0 + 0 = 45.00. At ValorAliq 18,
                        // vICMS = 8.10, and 45.00 is added to cVBC.
                        cTemp = Util.Moeda(Util.Moeda(cTotal, 2) - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                        if (iCST == 90)
                            writer.WriteStartElement("ICMS90");
                        else
                            writer.WriteStartElement("ICMS00");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CST", iCST.ToString().PadLeft(2, '0'));
                        writer.WriteElementString("modBC", "3");
                        writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                        cVBC = cVBC + cTemp;
                        // Uses the same expression as the vICMS element, so cVICMS matches the sum
                        // of the item values.
                        cVICMS = cVICMS + Util.Moeda(Util.FormatABNT((cTemp * ValorAliq / 100).ToString()), 2);
                        writer.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(ValorAliq, 2).ToString()));
                        writer.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(Util.FormatABNT(((cTemp * ValorAliq / 100).ToString())), 2).ToString()));
                        // This is the item's ICMS, which the PIS/COFINS base drops when the CFOP
                        // has cgh_exclusaoicms = 1 and the retroactive date applies.
                        cValorExcIcms = Util.Moeda(Util.FormatABNT(((cTemp * ValorAliq / 100).ToString())), 2);
                        writer.WriteEndElement();
                        break;
                    case 20: // INCIDENCIA DO ICMS NORMAL COM REDUCAO DE BASE DE CALCULO      
                        cTemp = Util.Moeda(Util.Moeda(cTotal, 2) - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                        writer.WriteStartElement("ICMS20");
                        // Base after the reduction. Example: 45.00 with cRedBase 20 gives 45.00 −
                        // 9.00 = 36.00, and at 18 vICMS = 6.48.
                        cTemp = Util.Moeda(Convert.ToDecimal(cTemp - ((cTemp * cRedBase / 100))), 2);
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CST", iCST.ToString().PadLeft(2, '0'));
                        writer.WriteElementString("modBC", "3");
                        writer.WriteElementString("pRedBC", DBHelper.gvgpt(Util.Moeda(cRedBase, 2).ToString()));
                        writer.WriteElementString("vBC", DBHelper.gvgpt(Util.Moeda(cTemp, 2).ToString()));
                        cVBC = cVBC + cTemp;

                        // A nonzero cAliqInt takes precedence over ValorAliq, both for the element
                        // and for the running total.
                        if (cAliqInt != 0)
                        {
                            cVICMS = cVICMS + Util.Moeda(cTemp * cAliqInt / 100, 2);
                            writer.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(cAliqInt, 2).ToString()));
                            writer.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(((cTemp * cAliqInt / 100)), 2).ToString()));
                        }
                        else
                        {
                            cVICMS = cVICMS + Util.Moeda(cTemp * ValorAliq / 100, 2);
                            writer.WriteElementString("pICMS", DBHelper.gvgpt(Util.Moeda(ValorAliq, 2).ToString()));
                            writer.WriteElementString("vICMS", DBHelper.gvgpt(Util.Moeda(((cTemp * ValorAliq / 100)), 2).ToString()));
                        }

                        if (bBeneficio == true)
                        {
                            // In the listed UFs, a zero or negative benefit is not added to the
                            // total. In any other UF it is added even though no tag is written.
                            if (bIsCEST == false || cValor_Beneficio > 0)
                            {
                                // vICMSDeson and motDesICMS are written together, and only when
                                // the rounded benefit is positive.
                                if (Util.Moeda(cValor_Beneficio, 2) > 0)
                                {
                                    writer.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(cValor_Beneficio, 2).ToString()));
                                    writer.WriteElementString("motDesICMS", "9"); //MOTIVO BENEFICIO
                                }
                                // This running amount becomes vICMSDeson in Totalizacao.
                                cValorDesoneracao = cValorDesoneracao + Util.Moeda(cValor_Beneficio, 2);
                            }
                        }
                        writer.WriteEndElement();//ICMS20
                        break;
                    case 40: // ICMSISENTA BAIXAR DA BASE
                    case 41: // ICMSNÃO TRIBUTADO COMO ISENTA
                    case 50: // ICMSSUSPENSÃO BAIXAR DA BASE
                        // CSTs 40, 41 and 50 all use the ICMS40 tag, while the CST element keeps
                        // the real code.
                        writer.WriteStartElement("ICMS40");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CST", iCST.ToString().PadLeft(2, '0'));

                        //ICMS desonerado
                        if (bBeneficio == true)
                        {
                            if (bIsCEST == false || cValor_Beneficio > 0)
                            {
                                if (Util.Moeda(cValor_Beneficio, 2) > 0)
                                {
                                    writer.WriteElementString("vICMSDeson", DBHelper.gvgpt(Util.Moeda(cValor_Beneficio, 2).ToString()));
                                    writer.WriteElementString("motDesICMS", "9"); //MOTIVO BENEFICIO
                                }
                                cValorDesoneracao = cValorDesoneracao + Util.Moeda(cValor_Beneficio, 2);
                            }
                        }
                        writer.WriteEndElement();//ICMS40
                        break;
                    // CST 60 adds nothing to cVBC or cVICMS.
                    case 60: // ICMS 60 CORRIGIDO
                        writer.WriteStartElement("ICMS60");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CST", iCST.ToString().PadLeft(2, '0'));
                        // Only RS writes the effective fields. pRedBCEfet is fixed at 0.00 and the
                        // rate is cAliqInt. Example: a base of 45.00 at 17 gives vICMSEfet 7.65.
                        if (empresa.UF == "RS")
                        {
                            cbaseCalculo = Util.Moeda(Util.Moeda(cTotal, 2) - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                            base_calc_bkp = cAliqInt;

                            writer.WriteElementString("pRedBCEfet", "0.00");
                            writer.WriteElementString("vBCEfet", DBHelper.gvgpt(Util.Moeda(cbaseCalculo, 2).ToString()));
                            writer.WriteElementString("pICMSEfet", DBHelper.gvgpt(Util.Moeda(base_calc_bkp, 2).ToString()));
                            writer.WriteElementString("vICMSEfet", DBHelper.gvgpt(Util.Moeda((base_calc_bkp * cbaseCalculo / 100), 2).ToString()));
                        }
                        writer.WriteEndElement();//ICMS60
                        break;
                    case 61: // ICMS 61 - Tributação monofásica sobre combustíveis cobrada anteriormente
                        writer.WriteStartElement("ICMS61");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CST", iCST.ToString().PadLeft(2, '0'));
                        decimal qBCMonoRet = 0, adRemICMSRet = 0, vICMSMonoRet = 0;

                        // An empty or DBNull combqtrib writes three zeros.
                        if (!string.IsNullOrEmpty(rsProd["combqtrib"].ToString()))
                        {
                            // Example: combqtrib 0.5 × quant 40 = 20, and with comadremicms 1.2,
                            // vICMSMonoRet = 24.00. The product uses the unrounded rate, while
                            // adRemICMSRet is written with two places.
                            qBCMonoRet = Convert.ToDecimal(rsProd["combqtrib"]) * Convert.ToDecimal(rsProd["quant"]);
                            adRemICMSRet = Convert.ToDecimal(rsProd["comadremicms"]);
                            vICMSMonoRet = qBCMonoRet * adRemICMSRet;
                        }
                        else
                        {
                            qBCMonoRet = 0;
                            adRemICMSRet = 0;
                            vICMSMonoRet = 0;
                        }

                        writer.WriteElementString("qBCMonoRet", DBHelper.gvgpt(Util.Moeda(qBCMonoRet, 2).ToString()));
                        writer.WriteElementString("adRemICMSRet", DBHelper.gvgpt(Util.Moeda(adRemICMSRet, 2).ToString()));
                        writer.WriteElementString("vICMSMonoRet", DBHelper.gvgpt(Util.Moeda(vICMSMonoRet, 2).ToString()));

                        writer.WriteEndElement(); //ICMS61
                        break;
                    // Simples Nacional codes are padded to three digits, and 102 and 300 share the
                    // ICMSSN102 tag.
                    case 102: //ICMS SN 102- TRIBUTADO INTEGRALMENTE
                    case 300: //ICMS SN 300
                        writer.WriteStartElement("ICMSSN102");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CSOSN", iCST.ToString().PadLeft(3, '0'));
                        writer.WriteEndElement();
                        break;
                    case 400: // ICMSSN 400 - NÃO TRIBUTATADA - Simples Nacional
                        writer.WriteStartElement("ICMSSN400");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CSOSN", iCST.ToString().PadLeft(3, '0'));
                        writer.WriteEndElement();
                        break;
                    case 500: // ICMFSSN 500
                        writer.WriteStartElement("ICMSSN500");
                        writer.WriteElementString("orig", rsProd["es1_origem"].ToString());
                        writer.WriteElementString("CSOSN", iCST.ToString().PadLeft(3, '0'));
                        if (empresa.UF == "RS")
                        {
                            cbaseCalculo = Util.Moeda(Util.Moeda(cTotal, 2) - Convert.ToDecimal(rsProd["desconto"]) + Convert.ToDecimal(rsProd["acrescimo"]) + Convert.ToDecimal(rsProd["frete"]), 2);
                            base_calc_bkp = cAliqInt;

                            writer.WriteElementString("pRedBCEfet", "0.00");
                            writer.WriteElementString("vBCEfet", DBHelper.gvgpt(Util.Moeda(cbaseCalculo, 2).ToString()));
                            writer.WriteElementString("pICMSEfet", DBHelper.gvgpt(Util.Moeda(base_calc_bkp, 2).ToString()));
                            writer.WriteElementString("vICMSEfet", DBHelper.gvgpt(Util.Moeda((base_calc_bkp * cbaseCalculo / 100), 2).ToString()));
                        }
                        writer.WriteEndElement();
                        break;

                }
                writer.WriteEndElement();// ICMS
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Opens imposto and leaves it open, so the tax groups written next go inside it, and the
        /// matching WriteEndElement belongs to the caller.
        /// </summary>
        private bool Detalhamento_Imposto_IBPT(out decimal vlrTotalIBPT, ref decimal ValorTribIBPT, ref decimal ValorTribEst, ref decimal ValorTribMun, out decimal vIBPT, out decimal vIBPTEst, out decimal vIBPTMun, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                writer.WriteStartElement("imposto");
                // Example: a total of 45.00 at es1_tribtot 10 gives 4.50. Each part is rounded on
                // its own before the parts are summed.
                vIBPT = Util.Moeda(Convert.ToDecimal(rsProd["total"]) * Convert.ToDecimal(rsProd["es1_tribtot"]) / 100, 2);
                vIBPTEst = Util.Moeda(Convert.ToDecimal(rsProd["total"]) * Convert.ToDecimal(rsProd["es1_tribestadual"]) / 100, 2);
                vIBPTMun = Util.Moeda(Convert.ToDecimal(rsProd["total"]) * Convert.ToDecimal(rsProd["es1_tribmunicipal"]) / 100, 2);
                // A negative total or rate, such as on a returned item, would give a negative
                // share, so each share is clamped to zero.
                if (vIBPT < 0)
                    vIBPT = 0;
                if (vIBPTEst < 0)
                    vIBPTEst = 0;
                if (vIBPTMun < 0)
                    vIBPTMun = 0;
                vlrTotalIBPT = vIBPT + vIBPTEst + vIBPTMun;
                if (vlrTotalIBPT < 0)
                    vlrTotalIBPT = 0;
                writer.WriteElementString("vTotTrib", DBHelper.gvgpt(Util.Moeda(vlrTotalIBPT, 2).ToString()));
                // Accumulates the same clamped parts, so vTotTrib in Totalizacao equals the sum of
                // the item values.
                ValorTribIBPT = ValorTribIBPT + vIBPT;
                ValorTribEst = ValorTribEst + vIBPTEst;
                ValorTribMun = ValorTribMun + vIBPTMun;
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes into whatever element the caller has open. Only positive amounts are written and
        /// summed; zero or negative ones are skipped. The totals add the unrounded amounts, while
        /// the elements show two places.
        /// </summary>
        private static void Detalhamento_DescontoAcrescimo(ref decimal cVDESC, ref decimal cVACR, XmlTextWriter writer, DataRow rsProd)
        {
            if (Convert.ToDecimal(rsProd["desconto"]) > 0)
            {
                writer.WriteElementString("vDesc", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["desconto"]), 2).ToString()));
                cVDESC = cVDESC + Convert.ToDecimal(rsProd["desconto"]);
            }
            if (Convert.ToDecimal(rsProd["acrescimo"]) > 0)
            {
                writer.WriteElementString("vOutro", DBHelper.gvgpt(Util.Moeda(Convert.ToDecimal(rsProd["acrescimo"]), 2).ToString()));
                cVACR = cVACR + Convert.ToDecimal(rsProd["acrescimo"]);
            }
        }

        /// <summary>
        /// Opens det and prod and leaves both open for the caller to fill and close.
        /// </summary>
        private bool Detalhamento_Codigo(string iTipo_CPROD, ref int iContItem, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                writer.WriteStartElement("det");
                // Incremented before it is written, so the first item gets nItem 1.
                iContItem = iContItem + 1;
                writer.WriteAttributeString("nItem", iContItem.ToString());

                writer.WriteStartElement("prod");
                // "0" uses codbusca padded to 13 digits, so "789123" becomes "0000000789123". Any
                // other value writes codprod as stored.
                if (iTipo_CPROD == "0")
                    writer.WriteElementString("cProd", rsProd["codbusca"].ToString().PadLeft(13, '0'));
                else
                    writer.WriteElementString("cProd", rsProd["codprod"].ToString());
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
