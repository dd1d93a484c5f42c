/*
 * Rebuilds parts of an NFC-e XML document (mod 65) for a sale, using the store's monthly sales log
 * tables and the product registry. Two helpers build SQL text. One selects rows from a month-named
 * wslinear..._arqs table. The other stages a sale's items in a temporary table whose columns are
 * the ones the Detalhamento methods read from rsProd. The Detalhamento methods and Identificacao
 * all write to one shared XmlTextWriter, so the element order in the output follows the order of
 * the calls and of the writes inside each method. Results also come back through ref and out
 * parameters, such as the running cVPROD total, the CST code and the scratch string tmp.
 */
using System;
using System.Linq;
using System.Data;
using System.Threading;
using System.Xml;
using System.Data.SqlClient;
using EvneNex.DB;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        #region Métodos

        /// <summary>
        /// Builds csql as a select on the wslinear..._arqs table for the month of sDataInicio, with
        /// sCriterio as its where clause. Numeric filters pass through Convert.ToInt64, so "007"
        /// becomes 7 and a non-numeric value throws. The table name always parses sDataInicio, even
        /// when ID is used, so an empty or unparsable start date throws here.
        /// </summary>
        private bool Filtros_WSLinearArqs(string sLoja, string sCaixa, string sSerie, string sNF, string sRV, string sDataInicio, string sDataFinal, double ID, out string csql, out string sCriterio)
        {
            try
            {
                sCriterio = "";
                if (ID > 0)
                {
                    // A positive ID is the only filter used; every other argument is ignored in
                    // this case.
                    sCriterio += " and id = " + ID.ToString();
                }
                else
                {
                    if (sCaixa != "")
                    {
                        sCriterio += " and caixa = " + Convert.ToInt64(sCaixa).ToString();
                    }
                    if (sSerie != "")
                    {
                        sCriterio += " and serie = " + Convert.ToInt64(sSerie).ToString();
                    }
                    if (sNF != "")
                    {
                        
                            sCriterio += " and num_nfce = " + Convert.ToInt64(sNF).ToString();
                        
                    }
                    // A sale number of "0" is treated the same as an empty one, so it adds no
                    // filter.
                    if (sRV != "" && sRV != "0")
                    {
                        sCriterio += " and rv = " + Convert.ToInt64(sRV).ToString();
                    }
                    if (sLoja != "")
                    {
                        sCriterio += " and loja = " + Convert.ToInt64(sLoja).ToString();
                    }
                    // A range is used only when both dates are set and differ. Equal dates, or a
                    // start date alone, give a single-day equality. An end date alone adds no date
                    // filter.
                    if (sDataInicio != "" && sDataFinal != "" && sDataInicio != sDataFinal)
                    {
                        sCriterio += " and data between '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd") + "' and '" + Convert.ToDateTime(sDataFinal).ToString("yyyy-MM-dd") + "'";
                    }
                    else if (sDataInicio != "")
                    {
                        sCriterio += " and data = '" + Convert.ToDateTime(sDataInicio).ToString("yyyy-MM-dd") + "'";
                    }
                }
                if (sCriterio != "")
                {
                    // The "1=1" prefix lets each term start with " and". When no filter was given,
                    // sCriterio stays empty and the select returns the whole table.
                    sCriterio = "where 1=1" + sCriterio;
                }
                // The table name is "wslinear", then the month as MM, then the two-digit year as
                // yy, then "_arqs". For example, month 03 of year 24 gives wslinear0324_arqs.
                csql = "select * from wslinear" + Convert.ToDateTime(sDataInicio).ToString("MM") + Convert.ToDateTime(sDataInicio).ToString("yy") + "_arqs " + sCriterio;
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Writes the taxable-unit group for one item: cEANTrib, uTrib, qTrib and vUnTrib. Layout
        /// 3.10 always writes an empty cEANTrib. Layout 4.00 decides between the padded barcode and
        /// "SEM GTIN". Any other layout writes no cEANTrib at all. tmp is overwritten only on the
        /// 4.00 path.
        /// </summary>
        private bool Detalhamento_Tributacao(string sVersaoLayout, ref string tmp, decimal cQtde, decimal cPrunit, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                switch (sVersaoLayout)
                {
                    case "3.10":
                        writer.WriteElementString("cEANTrib", "");
                        break;
                    case "4.00":
                        // Reads the gtin flag for this exact barcode (zero-padded to 13) and
                        // product pair from es1a. Only the value "1" allows the barcode to be
                        // written.
                        tmp = DBHelper.LerNome("es1a", "es1_codbarra = '" + rsProd["codbusca"].ToString().PadLeft(13, '0') + "' and es1_cod = " + rsProd["codprod"].ToString(), "gtin", "N", "", "", null);
                        if (tmp == "1" && Util.CalculaEAN(rsProd["codbusca"].ToString().PadLeft(13, '0')))
                        {
                            // A non-zero es1_origem always accepts the barcode. Origin "0"
                            // requires a match on the leading digits of the barcode converted to a
                            // number, so padding zeros are dropped first. For example, "0012345"
                            // becomes 12345, and its first character "1" matches.
                            if (rsProd["es1_origem"].ToString() != "0" || (rsProd["es1_origem"].ToString() == "0" && (Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 3) == "789" || (Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 3) == "790" || Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 1) == "1" || Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 1) == "2"))))
                            {
                                writer.WriteElementString("cEANTrib", rsProd["codbusca"].ToString().PadLeft(13, '0'));
                            }
                            else
                            {
                                writer.WriteElementString("cEANTrib", "SEM GTIN");
                            }
                        }
                        else
                        {
                            writer.WriteElementString("cEANTrib", "SEM GTIN");
                        }
                        break;
                }

                // Fuel items (es1_combustivel 1) with this one ANP code get the unit KG. Every
                // other item uses its registered es1_um, in upper case.
                if (rsProd["es1_combustivel"] != null && Convert.ToInt16(rsProd["es1_combustivel"]) == 1 && rsProd["anp_cod"] != null && rsProd["anp_cod"].ToString().Equals("210203001"))
                {
                    writer.WriteElementString("uTrib", "KG");
                } 
                else
                {
                    writer.WriteElementString("uTrib", rsProd["es1_um"].ToString().ToUpper());
                }

                // The quantity is rounded to 4 decimals and the unit value to 3 through
                // Util.Moeda, and each is then formatted by DBHelper.gvgpt before writing.
                writer.WriteElementString("qTrib", DBHelper.gvgpt(Util.Moeda(cQtde, 4).ToString()));
                writer.WriteElementString("vUnTrib", DBHelper.gvgpt(Util.Moeda(cPrunit, 3).ToString()));
            
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes uCom, qCom, vUnCom and vProd for one item and returns the quantity, unit price
        /// and total. The total is also given back as cTemp and added to the running cVPROD, so
        /// cVPROD adds up every item priced through this method.
        /// </summary>
        private bool Detalhamento_Precificacao(bool bExisteLogAtacarejo, ref decimal cVPROD, out decimal cTemp, out decimal cQtde, out decimal cPrunit, out decimal cTotal, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                // Builds the unit from the first character in upper case and the last in lower
                // case, so "UN" becomes "Un" and "kg" becomes "Kg". An empty es1_um makes
                // Substring throw.
                writer.WriteElementString("uCom", rsProd["es1_um"].ToString().Substring(0, 1).ToUpper() + Util.Right(rsProd["es1_um"].ToString(), 1).ToLower());

                #region Atacarejo
                if (bExisteLogAtacarejo)
                {
                    // The logatacarejo columns are non-null only when the left join in
                    // Filtros_Detalhamento found a matching row. In that case the wholesale
                    // quantity, item value and total replace the values from the log.
                    if (rsProd["totalatacad"] != System.DBNull.Value && rsProd["totalatacad"] != null)
                    {
                        cQtde = Util.Moeda(Convert.ToDecimal(rsProd["qtde"]), 4);
                        cPrunit = Util.Moeda(Convert.ToDecimal(rsProd["valor_item"]), 3);
                        cTotal = Util.Moeda(Util.FormatABNT(rsProd["totalatacad"].ToString()), 2);
                    }
                    else
                    {
                        cQtde = Util.Moeda(Convert.ToDecimal(rsProd["quant"]), 4);
                        cPrunit = Util.Moeda(Convert.ToDecimal(rsProd["prunit"]), 3);
                        // The total drops both acrescimo and frete. In the staged table one of the
                        // two is always 0, so this takes away the log's acrescimo either way. For
                        // example, total 10.50 with acrescimo 0.50 gives 10.00. The result is
                        // rounded to 2 decimals.
                        cTotal = Util.Moeda(Util.FormatABNT((Convert.ToDecimal(rsProd["total"]) - Convert.ToDecimal(rsProd["acrescimo"]) - Convert.ToDecimal(rsProd["frete"])).ToString()), 2);
                    }
                }
                #endregion Atacarejo
                else
                {
                    // Without a logatacarejo table, the quantity, unit price and net total always
                    // come from the log columns.
                    cQtde = Util.Moeda(Convert.ToDecimal(rsProd["quant"]), 4);
                    cPrunit = Util.Moeda(Convert.ToDecimal(rsProd["prunit"]), 3);
                    cTotal = Util.Moeda(Util.FormatABNT((Convert.ToDecimal(rsProd["total"]) - Convert.ToDecimal(rsProd["acrescimo"]) - Convert.ToDecimal(rsProd["frete"])).ToString()), 2);
                }
                writer.WriteElementString("qCom", DBHelper.gvgpt(cQtde.ToString()));
                writer.WriteElementString("vUnCom", DBHelper.gvgpt(cPrunit.ToString()));
                writer.WriteElementString("vProd", DBHelper.gvgpt(cTotal.ToString()));

                cTemp = cTotal;
                // cVPROD is passed by ref so the caller's sum keeps growing across items.
                cVPROD = cVPROD + cTemp;
          
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes NCM, an optional CEST, an optional cBenef and the CFOP for one item. Through iCST
        /// it returns the tax situation code chosen for the company's regime. The tax code read
        /// from the sales log is replaced by the one in the product registry (icmscad) whenever
        /// they differ, and the same is done for the rate. The loop can update the log's tributo
        /// column and then evaluate a second time.
        /// </summary>
        private bool Detalhamento_Fiscal(string sLoja, Empresa clsEmp, ref bool bGerar_Beneficio, ref bool bBeneficio, ref string csql, string sCriterio, DataRow rs, ref string strCFOP, out string CodAliq, out string CodAliqCad, ref int iCST, out decimal ValorAliq, out decimal ValorAliqCad, XmlTextWriter writer, DataRow rsProd, ref decimal cAliqInt, ref decimal cRedBase, ref CFOPRecriarXML cfop, out bool TribAlterada)
        {
            try
            {
                CodAliq = rsProd["codpdv"].ToString();
                CodAliqCad = rsProd["icmscad"].ToString();
                ValorAliq = Convert.ToDecimal(rsProd["valor"]);
                ValorAliqCad = Convert.ToDecimal(rsProd["icmscadvalor"]);
                cAliqInt = Convert.ToDecimal(rsProd["aliqicmsent"]);

                if (CodAliq != CodAliqCad)
                {
                    CodAliq = CodAliqCad;
                }
                if (ValorAliq != ValorAliqCad)
                {
                    ValorAliq = ValorAliqCad;
                }
                // The NCM is cleaned with Util.RemoveTelefone and left-padded to 8 digits.
                writer.WriteElementString("NCM", Util.RemoveTelefone(rsProd["es1_ncm"].ToString()).PadLeft(8, '0'));
                string cest = "";

                do
                {
                    // TribAlterada and cest are reset at the start of every pass. A second pass
                    // happens only when the update below ran on the pass before.
                    TribAlterada = false;
                    cest = "";
                    // CEST is written only for tax code "F" when the cleaned value is numeric and
                    // greater than zero, left-padded to 7 digits. Otherwise cest stays
                    // numeric-checked but unwritten, or empty.
                    if (CodAliq == "F" && rsProd["es1_cest"].ToString() != "")
                    {
                        cest = Util.RemoveTelefone(rsProd["es1_cest"].ToString().Trim());
                        if (Util.IsNumeric(cest))
                        {
                            if (Convert.ToInt64(cest) > 0)
                            {
                                writer.WriteElementString("CEST", cest.PadLeft(7, '0'));
                            }
                        }
                    }
                    // emp_regime 2 or 3 uses the two-digit codes below. Any other regime falls to
                    // the three-digit branch.
                    if (clsEmp.emp_regime == 3 || clsEmp.emp_regime == 2)
                    {
                        if (CodAliq == "F")
                        {
                            // For "F" the product's es1_st is used as it stands, so "060" parses
                            // to 60. A stored 0 is replaced by 60.
                            iCST = Convert.ToInt32(rsProd["es1_st"].ToString());
                            if (iCST == 0)
                            {
                                iCST = 60;
                            }
                        }
                        else if (CodAliq == "I")
                        {
                            iCST = 40;
                        }
                        else if (CodAliq == "N")
                        {
                            iCST = 41;
                        }
                        else if (CodAliq == "OU")
                        {
                            // For "OU", a rate of 0 gives 40 and a positive rate gives 0. A
                            // negative rate leaves iCST at the value the caller passed in.
                            if (ValorAliq == 0)
                            {
                                iCST = 40;
                            }
                            else if (ValorAliq > 0)
                            {
                                iCST = 0;
                            }
                        }
                        else if (CodAliq != "F" && CodAliq != "I" && CodAliq != "N" && CodAliq != "OU" && ValorAliq > 0)
                        {
                            // iCST = 0 ou, em regime especial configurado para a UF, o CST do produto
                            iCST = CSTRegimeEspecial(clsEmp.UF, rsProd["es1_st"], 0);
                        }
                        else if (CodAliq != "F" && CodAliq != "I" && CodAliq != "N" && CodAliq != "OU" && ValorAliq == 0)
                        {
                            iCST = 40;
                        }
                        else if (CodAliq.Substring(0, 1) == "T")
                        {
                            iCST = 0;
                        }
                        else if (ValorAliq > 0)
                        {
                            iCST = 0;
                        }
                        else
                        {
                            iCST = 40;
                        }
                        #region VERIFICAR_ALIQUOTA_REDUCAO
                        // When the parameter is "1" and es1_st is "020", RetornarAliquotaReducao
                        // may set cAliqInt and cRedBase. Any non-zero reduction then forces CST
                        // 20, which overrides the choice made above.
                        if (DBHelper.LerParametro("EXP_ALIQUOTA_REDUCAO_ICMS", true, 9999) == "1" && rsProd["es1_st"].ToString() == "020")
                        {
                            RetornarAliquotaReducao(Convert.ToDouble(rsProd["codprod"]), Convert.ToInt32(clsEmp.Emp_Codigo), ref cAliqInt, ref cRedBase);
                            if (cRedBase != 0)
                            {
                                iCST = 20;
                            }

                        }
                        #endregion
                        #region BENEFICIO_FISCAL
                        // The parameter must be an integer string. Zero turns benefit generation
                        // off, any other integer turns it on, and text that is not an integer
                        // throws.
                        bGerar_Beneficio = Convert.ToBoolean(Convert.ToInt32(DBHelper.LerParametro("NF_e_NFCe_BENEFICO_FISCAL", true, 9999)));
                        bBeneficio = false;
                        // The null-conditional chain covers null values. A DBNull value turns into
                        // "" through ToString.
                        string sCbenef = rsProd["es1_beneficio"]?.ToString()?.Trim() ?? "";
                        
                        // cBenef is written only when generation is on and the code is non-empty
                        // and non-numeric, and only when CST is not 0. For example, "SP123" is
                        // written while "12345" is skipped.
                        if (bGerar_Beneficio &&
                            !string.IsNullOrEmpty(sCbenef) &&
                            !Util.IsNumeric(sCbenef) &&
                            iCST != 0)
                        {
                            writer.WriteElementString("cBenef", Util.RemoveTelefone(rsProd["es1_beneficio"].ToString()));
                            bBeneficio = true;
                        }
                        #endregion BENEFICIO_FISCAL
                    }
                    #region Regime Normal
                    else
                    {
                        // In this branch, codes "I" and "N", and any zero rate, give 300, and "F"
                        // gives 500. "OU" with a non-zero rate, a code starting with "T", or a
                        // positive rate gives 102. No cBenef is written in this branch.
                        if (CodAliq == "F") { iCST = 500; }
                        else if (CodAliq == "I")
                        {
                            iCST = 300;
                        }
                        else if (CodAliq == "N")
                        {
                            iCST = 300;
                        }
                        else if (CodAliq == "OU")
                        {
                            if(ValorAliq == 0)
                            {
                                iCST = 300;
                            }
                            else
                            {
                                iCST = 102;
                            }
                        }
                        else if (CodAliq != "F" && CodAliq != "I" && CodAliq != "N" && CodAliq != "OU" && ValorAliq == 0)
                        {
                            iCST = 300;
                        }
                        else if (CodAliq.Substring(0, 1) == "T")
                        {
                            iCST = 102;
                        }
                        else if (ValorAliq > 0)
                        {
                            iCST = 102;
                        }
                        else
                        {
                            iCST = 300;
                        }
                    }
                    #endregion Regime Normal

                    // This runs when the sale's wscstat is 806, no CEST was written, the code
                    // differs from the registry, and Util.Validar_CodCST accepts iCST. It stores
                    // the registry code in the log, switches to the registry code and rate, and
                    // sets TribAlterada to loop once more.
                    if (!TribAlterada && Convert.ToInt32(rs["wscstat"]) == 806 && String.IsNullOrEmpty(cest) && CodAliq != CodAliqCad && Util.Validar_CodCST(iCST))
                    {
                        // The log table name is "log", then the store padded to 3 digits, then
                        // "venda", then MMYY from the sale date. The lv alias is kept because
                        // sCriterio, like the one Filtros_Detalhamento builds, names lv columns.
                        csql = "update log" + sLoja.PadLeft(3, '0') + "venda" + Convert.ToDateTime(rs["data"]).ToString("MM") + Convert.ToDateTime(rs["data"]).ToString("yy") + " lv ";
                        csql += "set tributo = '" + CodAliqCad + "' ";
                        csql += sCriterio;
                        csql += " and codprod = " + Convert.ToDouble(rsProd["codprod"]).ToString();
                        BaseModel.ExecutaQuery(csql);
                        CodAliq = CodAliqCad;
                        ValorAliq = ValorAliqCad;
                        TribAlterada = true;
                    }
                    else
                    {
                        TribAlterada = false;
                    }
                } while (TribAlterada);

                // The CFOP comes from BackCFOP using the production flag, the final tax code in
                // upper case, the fuel flag and the ANP code. An ANP code of null is passed as "".
                strCFOP = BackCFOP(cfop, Convert.ToInt32(rsProd["es1_producao"]), CodAliq.ToUpper(), 
                    Convert.ToInt32(rsProd["es1_combustivel"]), 
                    rsProd["anp_cod"] == null ? "" : rsProd["anp_cod"].ToString());

                writer.WriteElementString("CFOP", strCFOP);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Prepares a temporary table that stages one sale's items joined to product, tax,
        /// PIS/COFINS, ANP and fuel data. Only the drop statement runs here. The create statement
        /// is returned in csql for the caller to run. sCriterio is returned on its own so the same
        /// caixa, data and cupom filter can be reused against the lv alias.
        /// </summary>
        private bool Filtros_Detalhamento(string sLoja, out string csql, out string sCriterio, out string TabProdTemp, out bool bExisteLogAtacarejo, 
            DataRow rs, string DataRVMov, bool bEntregaDomicilio)
        {
            try
            {
                // bExisteLogAtacarejo records whether the la columns are added to the select.
                // Detalhamento_Precificacao reads those columns only when this flag is true.
                bExisteLogAtacarejo = BaseModel.TabelaExiste("logatacarejo");
                // The name takes a random suffix from 1 to 499999999, and any table with the same
                // name is dropped first.
                TabProdTemp = "apuraitenstmp" + random.Next(1, 500000000);
                csql = "drop table if exists " + TabProdTemp;
                BaseModel.ExecutaQuery(csql);
                // For home delivery, the log's acrescimo is moved into the frete column and
                // acrescimo becomes 0. Otherwise it stays as acrescimo and frete is 0.
                string sCampoEntregar = bEntregaDomicilio ? " 0 as acrescimo, lv.acrescimo as frete " : "lv.acrescimo as acrescimo, 0 as frete ";
                csql = "create table " + TabProdTemp + " (select lv.data, lv.cupom, lv.item, lv.codprod, lv.codbusca, lv.quant, ";
                csql += "lv.prunit, lv.desconto, " + sCampoEntregar + ", lv.total,";
                csql += "lv.totdesc, es1.es1_st, es1.es1_producao, es1.es1_ncm, es1.es1_tribtot, es1.es1_tribestadual, ";
                csql += "es1.es1_tribmunicipal, es1.es1_cest, lv.tributo, lv.es1_piscofins, pc.tab_valor, pc.tab_cofins, ";
                csql += "lv.es1_cstpis, es1.es1_um, es1.es1_origem, icms.codpdv, icms.valor as valor, es1.es1_acrescimo_pdv, ";
                csql += "lv.operador, es1a.es1_qtvenda, es1a.es1_descembalagem, es1.es1_beneficio, ";
                // These three subqueries return the registry tax code, its rate and the entry ICMS
                // rate. Detalhamento_Fiscal compares these against the code and rate joined from
                // the log's tributo.
                csql += @"(select codpdv from icms where codigo = es1.es1_tributacao) as icmscad, ";
                csql += "(select valor from icms where codigo = es1.es1_tributacao) as icmscadvalor, ";
                csql += "(SELECT valor FROM icms WHERE codigo = es1.es1_icmsent) AS aliqicmsent, ";
                csql += @"anp.codigo as anp_cod, anp.descricao as anp_descricao, es1.es1_combustivel, es1.es1_vpart, es1p.anp_mixgn, es1con.umtrib as combumtrib, es1con.qtrib as combqtrib, es1con.adremicms as comadremicms";
                if (bExisteLogAtacarejo)
                {
                    csql += ", la.qtde, la.valor_item, la.total as totalatacad";
                }
                csql += " from log" + sLoja.PadLeft(3, '0') + "venda" + Convert.ToDateTime(rs["data"]).ToString("MM") + Convert.ToDateTime(rs["data"]).ToString("yy") + " lv ";
                if (bExisteLogAtacarejo)
                {
                    // lv.item is cast to a signed integer so it matches la.item. The join is also
                    // limited to the current store.
                    csql += "left join logatacarejo la on lv.cupom = la.cupom and lv.data = la.data and lv.caixa = la.caixa and cast(lv.item AS SIGNED) = la.item and la.empresa = " + Convert.ToInt32(sLoja).ToString() + " ";
                }
                csql += "inner join es1 on es1.es1_cod = lv.codprod  and es1.es1_empresa = " + Convert.ToInt32(sLoja).ToString() + " ";
                csql += "inner join es1p on es1.es1_cod = es1p.es1_cod ";
                csql += "left join es1a on lv.codbusca = es1a.es1_codbarra ";
                csql += "left join icms on lv.tributo = icms.codpdv ";
                csql += "left join st_piscofins pc on lv.es1_piscofins = pc.tab_cod ";
                csql += "left join st_anp anpcad on es1p.cod_anp = anpcad.tab_cod left join st_anp_nfe anp on anpcad.tab_desc = anp.codigo ";
                csql += "left join es1_combustivel es1con on es1con.es1_cod = es1.es1_cod ";
                // The month table is chosen from rs["data"], but the day filter uses DataRVMov.
                // The register (caixa) is padded to 3 digits and the sale number (cupom) to 6.
                sCriterio = "where lv.caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and lv.data = '" + Convert.ToDateTime(DataRVMov).ToString("yyyy-MM-dd") + "' and lv.cupom = '" + rs["rv"].ToString().PadLeft(6, '0') + "'";
                csql += sCriterio;
                // Leaves out items that have a logcancel row of tipo 2 for the same sale. group by
                // item keeps one row per item, in ascending item order.
                csql += " and lv.item not in(select item from logcancel lc where lc.cupom = lv.cupom ";
                csql += "and lc.data = lv.data and lc.caixa = lv.caixa and lc.tipo=2 and lc.empresa = " + Convert.ToInt32(sLoja).ToString() + ") group by lv.item order by lv.item asc)";
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the product's CST only when the parameter lists the pair of this UF and that
        /// code. Otherwise it returns iCSTPadrao. A CST that is empty, non-numeric or 0, or any
        /// exception, also gives iCSTPadrao.
        /// </summary>
        private static int CSTRegimeEspecial(string sUF, object oCSTProduto, int iCSTPadrao)
        {
            try
            {
                int iCSTOriginal;
                if (!int.TryParse((oCSTProduto ?? "").ToString().Trim(), out iCSTOriginal) || iCSTOriginal == 0)
                    return iCSTPadrao;

                // Parâmetro do sistema: PDV_NFCE_CST_REGIME_ESPECIAL
                // Formato sugerido: UF|CODIGO;UF|CODIGO
                // Exemplos: SP|090;PA|190
                // Aceita também separador por vírgula.
                string sConfig = (EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_CST_REGIME_ESPECIAL", false, 9999) ?? "").Trim()
                    .Replace(" ", "")
                    .Replace(",", ";")
                    .ToUpper();

                // An empty parameter falls back to a single SP entry.
                if (sConfig == "")
                    sConfig = "SP|090";

                // Wrapping the list in ';' means only whole entries match. For example, UF "sp"
                // with product CST "90" builds ";SP|", "90" and "090". ";SP|090;" does not contain
                // ";SP|90;" but does contain ";SP|090;", so 90 is returned. This is why both
                // paddings are tried.
                sConfig = ";" + sConfig + ";";
                string sToken = ";" + (sUF ?? "").Trim().ToUpper() + "|";
                string sCOD2 = iCSTOriginal.ToString().PadLeft(2, '0');
                string sCOD3 = iCSTOriginal.ToString().PadLeft(3, '0');

                if (sConfig.Contains(sToken + sCOD2 + ";") || sConfig.Contains(sToken + sCOD3 + ";"))
                    return iCSTOriginal;

                return iCSTPadrao;
            }
            catch
            {
                return iCSTPadrao;
            }
        }

        /// <summary>
        /// Returns true when the entrega table has a non-zero vlr_entrega for this register, sale
        /// date and sale number. A missing vlr_entrega column gives false without running a query.
        /// A negative value also counts as true.
        /// </summary>
        private bool HasDelivery(DataRow rs, string DataRVMov)
        {
            try
            {
                if (!BaseModel.CampoExistente("entrega", "vlr_entrega"))
                {
                    return false;
                }
                string sCriterioEntregar = "caixa = '" + rs["caixa"].ToString().PadLeft(3, '0') + "' and dt_venda = '" + Convert.ToDateTime(DataRVMov).ToString("yyyy-MM-dd") + "'";
                sCriterioEntregar += " and cupom = '" + rs["rv"].ToString().PadLeft(6, '0') + "'";
                decimal vlrEntrega = Convert.ToDecimal(EvneNex.DB.DBHelper.LerNome("entrega", sCriterioEntregar, "vlr_entrega", "N", "", "", null));

                if (vlrEntrega == 0) return false;

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes xProd for one item. In environment 2, item 1 gets a fixed homologation text and
        /// everything else is skipped. Otherwise the description comes from the packaging text or
        /// from es1p, is cut to 24 or 38 characters, and has its accents removed.
        /// </summary>
        private bool Detalhamento_Descricao(int iTPAmb, ref string tmp, int nDescRed, bool bModoAtacarejo, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                if (iTPAmb == 2 && Convert.ToInt32(rsProd["item"].ToString()) == 1)
                {
                    writer.WriteElementString("xProd", "NOTA FISCAL EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL");
                }
                else
                {
                    #region Atacarejo
                    // In wholesale mode, tmp takes the packaging description only when es1_qtvenda
                    // is greater than 1 and es1_descembalagem is not null. If neither holds,
                    // whatever value tmp arrived with is kept.
                    if (bModoAtacarejo)
                    {
                        if (rsProd["es1_qtvenda"] != System.DBNull.Value &&
                            Convert.ToDouble(rsProd["es1_qtvenda"]) > 1 &&
                            rsProd["es1_descembalagem"] != System.DBNull.Value)
                        {
                            tmp = rsProd["es1_descembalagem"].ToString();
                        }
                    }
                    #endregion Atacarejo

                    // When no description was set, es1_compl is looked up first by the padded
                    // barcode and then by product code.
                    if (!bModoAtacarejo || (bModoAtacarejo && tmp == ""))
                    {
                        tmp = DBHelper.LerNome("es1p", "es1_codbarra = '" + rsProd["codbusca"].ToString().PadLeft(13, '0') + "'", "es1_compl", "C", "", "", null);
                        if (tmp == "")
                        {
                            tmp = DBHelper.LerNome("es1p", "es1_cod = " + rsProd["codprod"].ToString(), "es1_compl", "C", "", "", null);
                        }
                    }
                    // nDescRed 0 keeps 24 characters and any other value keeps 38. The cut happens
                    // before accent removal and Trim.
                    if (nDescRed == 0)
                    {
                        tmp = Util.Left(tmp, 24);
                    }
                    else
                    {
                        tmp = Util.Left(tmp, 38);
                    }
                    // The thread blocks for 200 ms on every item that reaches this path.
                    Thread.Sleep(200);
                    tmp = Util.RemoverAcentos(tmp, false, false, new[] { "/" });
                    writer.WriteElementString("xProd", tmp.Trim());
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Writes cEAN for one item. Layout 3.10 writes the padded barcode when Util.CalculaEAN
        /// accepts it and an empty value otherwise. Layout 4.00 follows the same gtin-flag and
        /// origin rules as cEANTrib in Detalhamento_Tributacao. tmp is cleared on return and on
        /// exception.
        /// </summary>
        private bool Detalhamento_EAN(string sVersaoLayout, ref string tmp, XmlTextWriter writer, DataRow rsProd)
        {
            try
            {
                switch (sVersaoLayout)
                {
                    case "3.10":
                        if (Util.CalculaEAN(rsProd["codbusca"].ToString().PadLeft(13, '0')))
                        {
                            writer.WriteElementString("cEAN", rsProd["codbusca"].ToString().PadLeft(13, '0'));
                        }
                        else
                        {
                            writer.WriteElementString("cEAN", "");
                        }
                        break;
                    case "4.00":
                        tmp = DBHelper.LerNome("es1a", "es1_codbarra = '" + rsProd["codbusca"].ToString().PadLeft(13, '0') + "' and es1_cod = " + rsProd["codprod"].ToString(), "gtin", "N", "", "", null);
                        if (tmp == "1" && Util.CalculaEAN(rsProd["codbusca"].ToString().PadLeft(13, '0')))
                        {
                            if (rsProd["es1_origem"].ToString() != "0" || (rsProd["es1_origem"].ToString() == "0" && (Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 3) == "789" || (Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 3) == "790" || Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 1) == "1" || Util.Left(Convert.ToDouble(rsProd["codbusca"]).ToString(), 1) == "2"))))
                            {
                                writer.WriteElementString("cEAN", rsProd["codbusca"].ToString().PadLeft(13, '0'));
                            }
                            else
                            {
                                writer.WriteElementString("cEAN", "SEM GTIN");
                            }
                        }
                        else
                        {
                            writer.WriteElementString("cEAN", "SEM GTIN");
                        }
                        break;
                }

                // Clearing tmp keeps the gtin flag from reaching the next method that takes tmp by
                // ref, such as Detalhamento_Descricao, which checks tmp against "".
                tmp = "";
                return true;
            }
            catch (Exception)
            {
                tmp = "";
                throw;
            }
        }

        /// <summary>
        /// Writes the whole ide element, opening and closing it here, and returns the sale number
        /// through sRV. It also sets the class fields intPagCnpj and intPagUsuario from the
        /// integracao table, where other code can read them after this call.
        /// </summary>
        private bool Identificacao(string strChaveNFe, string sVersaoLayout, int iTPAmb, Empresa clsEmp, string iTipo_CPROD, DataRow rs, string HoraRVMov, string sTimeZone, int iTPEmiss, XmlTextWriter writer, ref string sRV, bool bEntregaDomicilio)
        {
            try
            {
                #region Identificação

                writer.WriteStartElement("ide");
                writer.WriteElementString("cUF", clsEmp.UF_IBGE.ToString());
                // cNF is the sale number left-padded to 8 digits.
                writer.WriteElementString("cNF", rs["rv"].ToString().PadLeft(8, '0'));
                sRV = rs["rv"].ToString();
                writer.WriteElementString("natOp", "VENDA");
                if (sVersaoLayout == "3.10")
                {
                    writer.WriteElementString("indPag", "0");
                }
                writer.WriteElementString("mod", "65");
                writer.WriteElementString("serie", rs["serie"].ToString());
                writer.WriteElementString("nNF", rs["num_nfce"].ToString());
                // dhEmi joins the sale date, the text in HoraRVMov and the time zone suffix. These
                // must already be in the expected formats, because they are joined without any
                // checks.
                writer.WriteElementString("dhEmi", Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "T" + HoraRVMov + sTimeZone);
                writer.WriteElementString("tpNF", "1");
                writer.WriteElementString("idDest", "1");
                writer.WriteElementString("cMunFG", clsEmp.CidadeIBGE.ToString());
                writer.WriteElementString("tpImp", "4");
                writer.WriteElementString("tpEmis", string.Format("{0}", iTPEmiss));
                // cDV is the last character of strChaveNFe when one is given, or else of the
                // sale's stored chaveNFe.
                if (!String.IsNullOrEmpty(strChaveNFe))
                {
                    writer.WriteElementString("cDV", Util.Right(strChaveNFe, 1));
                }
                else
                {
                    writer.WriteElementString("cDV", Util.Right(rs["chaveNFe"].ToString(), 1));
                }
                writer.WriteElementString("tpAmb", string.Format("{0}", iTPAmb));
                writer.WriteElementString("finNFe", "1");
                writer.WriteElementString("indFinal", "1");
                // indPres is 4 for home delivery and 1 otherwise.
                if (bEntregaDomicilio)
                {
                    writer.WriteElementString("indPres", "4");
                }
                else
                {
                    writer.WriteElementString("indPres", "1");
                }

                // Reads the integration name whose value is SM or IFOOD. That name then selects
                // the CNPJ and user fields from the same table.
                string nome_integracao = DBHelper.LerNome("integracao", "nome_integracao in ('SM', 'IFOOD') ", "NOME_INTEGRACAO", "N", "", "", null).ToString().Trim();

                intPagCnpj = DBHelper.LerNome("integracao", "nome_integracao = '" + nome_integracao + "'", "intermed_pagcnpj", "C", "", "", null).ToString().Trim();
                intPagUsuario = DBHelper.LerNome("integracao", "nome_integracao = '" + nome_integracao + "'", "intermedpag_usuariovend", "C", "", "", null).ToString().Trim();

                // A name other than SM or IFOOD clears both the CNPJ and the name. A known name
                // with an empty CNPJ clears both as well. Otherwise '.', '-' and '/' are removed
                // from the CNPJ.
                if (nome_integracao != "SM" && nome_integracao != "IFOOD")
                {
                    intPagCnpj = "";
                    nome_integracao = "";
                }
                else if (!String.IsNullOrEmpty(intPagCnpj))
                {
                    intPagCnpj = intPagCnpj.Replace(".", "").Replace("-", "").Replace("/", "");
                }
                else
                {
                    intPagCnpj = "";
                    nome_integracao = "";
                }

                // indIntermed is 1 only when a name survived the checks above and the CNPJ is not
                // exactly ten spaces.
                if (nome_integracao != "" && intPagCnpj != "          ")
                {
                    writer.WriteElementString("indIntermed", "1");
                }
                else
                {
                    writer.WriteElementString("indIntermed", "0");
                }

                writer.WriteElementString("procEmi", "0");

                // verProc gets "_" and iTipo_CPROD added when that value is non-empty.
                if (iTipo_CPROD != "")
                {
                    writer.WriteElementString("verProc", "11.0.0_" + iTipo_CPROD);
                }
                else
                {
                    writer.WriteElementString("verProc", "11.0.0");
                }
                // Emission type 9 adds dhCont, equal to dhEmi, and a fixed justification text.
                if (iTPEmiss == 9)
                {
                    writer.WriteElementString("dhCont", Convert.ToDateTime(rs["data"]).ToString("yyyy-MM-dd") + "T" + HoraRVMov + sTimeZone);
                    writer.WriteElementString("xJust", "falta de conexao com os servicos da sefaz");
                }
                writer.WriteEndElement();
                #endregion identificacao
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        #endregion Métodos
    }
}
