/*
 * Rebuilds electronic invoice XML files for sale rows picked by store, till, series, note number,
 * sale number, date range or ID. For each sale row it first tries the Base64 copy stored with the
 * sale, and saves it to PathFile if that copy parses and passes the signature and protocol checks.
 * Otherwise it checks the sale log against the financial log and writes a new document into a
 * randomly named temporary file, calling the section writers in schema order: identification,
 * issuer, recipient, authorized downloaders, items, totals, transport, payment, intermediary and
 * additional information. It then hands that file and the protocol text to ProtocolarAssinarXML.
 * Failures put a code in cStat and a reason in xMotivo on objRetorno, copy the reason into
 * strErros, can show a message box, log, and return false. Those failure paths try to remove the
 * temporary file and the product work table.
 */
using System;
using System.Data;
using System.IO;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Windows.Forms;
using MySql.Data.MySqlClient;
using System.Data.SqlClient;
using System.Linq;
using GalnoNor;
using MideZo.Models;
using RenveLio;

namespace EvneNex.Model
{
    public partial class clsRecriar
    {
        #region "Recriar XML"
        /// <summary>
        /// Returns true once every selected row has been either saved from its stored copy or
        /// rebuilt. It returns false on the first hard failure. chv_nfce ends up holding the access
        /// key of the last row rebuilt, and PathFile may be rewritten by VerificarChaveAcesso. With
        /// visualizarExportar true, a log mismatch or a missing payment row does not return; the
        /// loop moves on and the method can still return true.
        /// </summary>
        public bool RecriarXMLMYSQL(ref string chv_nfce, ref object objRetorno, ref string strErros, string sLoja, string sCaixa, string sSerie, string sNF = "", string sRV = "", bool bMSG = true, string sDataInicio = "", string sDataFinal = "", string sVersaoLayout = "4.00", int iTPAmb = 1, string PathFile = "", string Str_xmlProt = "", double ID = 0, bool ignorarXMLBanco = false, bool visualizarExportar = false)
        {
            // Gate for the whole run and for each row. The month check can clear it before the try
            // block. Inside the loop the checks clear it, and each payment row found sets it back
            // to true. A row is written only while it is true.
            bool autorizadora = true;
            // One XmlDocument serves two purposes: it is loaded with each stored copy for
            // checking, and later passed to ProtocolarAssinarXML. It can therefore still hold
            // content from an earlier row.
            XmlDocument XMLDoc = new XmlDocument();
            XMLDoc.PreserveWhitespace = false;

            string var_cProd = "";
            string var_cOper = "";

            DataTable objdtVendas;
            DataTable objpagamentos;
            DataTable objItens;
            DataTable objitem = null;
            DataRow objpagamento = null;
            DataRow objDados = null;

            int iTamDesc = 0;
            Empresa mEmpresa = null;

            bool boolForcarRecriacao = false;

            // Read once per call, with store 9999 rather than the requested store. The value goes
            // to Identificacao and Detalhamento_Codigo for every item.
            string sTipoVerificaRecibo = EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_TIPO_CPROD", true, 9999);
            string sNomeArqTemp = "";

            bool exceptionTrbIpiItens = false;
            bool boolTpNFSaidaItens = false;

            decimal deTotalBaseDesoneradoIcms = 0;
            decimal deTotalIcmsDesonerado = 0;

            string msql;
            string strCSQLLogVenda;
            string sDestinatario = "";
            string tabProdTemp = "";
            strErros = "";

            // objRetorno is replaced here, so a caller's object never survives. cStat and xMotivo
            // are set through dynamic, which means a missing member would fail only at run time.
            objRetorno = new LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento();

            bool boolPrecificacao;
            bool TemDelivery;
            decimal nRecTot;
            decimal nRecTotAbs;

            // The CFOP lookup is loaded once per call. It is passed by ref to Detalhamento_Fiscal
            // for every item of every row, so any changes it makes carry over.
            CFOPRecriarXML mCFOPRecriarXML = CFOPRecriarXML.LoodCFOP();

            if (String.IsNullOrEmpty(sVersaoLayout))
            {
                sVersaoLayout = "4.00";
            }

            // Only the two-digit month text is compared. For example, sDataInicio in April and
            // sDataFinal in May give "04" against "05", and the run is refused. This code runs
            // outside the try block, so an unparseable date throws straight to the caller.
            if (!string.IsNullOrEmpty(sDataFinal))
            {
                if (Convert.ToDateTime(sDataInicio).ToString("MM") != Convert.ToDateTime(sDataFinal).ToString("MM"))
                {
                    if (bMSG)
                        MessageBox.Show("As Datas devem ser informadas apenas do mesmo mês. Verifique!");
                    autorizadora = false;
                }
            }

            if (!string.IsNullOrEmpty(PathFile))
            {
                // A missing target directory is created before any row is processed. The
                // stored-copy path and ProtocolarAssinarXML both write to PathFile.
                Util.ValidaPath(System.IO.Path.GetDirectoryName(PathFile));

                string pathToCheck = System.IO.Path.GetDirectoryName(PathFile);
                if (!Directory.Exists(pathToCheck))
                {
                    Directory.CreateDirectory(pathToCheck);
                }
            }

            // The description-length parameter is parsed as a 16-bit integer for this store and
            // passed to Detalhamento_Descricao. A non-numeric value throws here, before the try
            // block.
            iTamDesc = Convert.ToInt16(EvneNex.DB.DBHelper.LerParametro("PROD_DESC_REDUZIDA_39POSICOES", true, Convert.ToInt32(sLoja)));
            // This is a plain substring test on the parameter text, so any value containing the
            // characters "28" turns forced recreation on. The flag reaches Detalhamento_Descricao.
            if (EvneNex.DB.DBHelper.LerParametro("X_CUSTOMIZAR", false, Convert.ToInt32(sLoja)).ToString().IndexOf("28", 0) > -1)
            {
                boolForcarRecriacao = true;
            }
            else
            {
                boolForcarRecriacao = false;
            }

            // Padding happens after sLoja was already parsed for the parameter reads. PadLeft only
            // adds zeros and never cuts: store "7" becomes "007", note "123" becomes "000000123",
            // and sale "4567" becomes "00004567". Empty optional filters stay empty.
            sLoja = sLoja.PadLeft(3, '0');

            if (!string.IsNullOrEmpty(sCaixa))
                sCaixa = sCaixa.PadLeft(3, '0');

            if (!string.IsNullOrEmpty(sSerie))
                sSerie = sSerie.PadLeft(3, '0');

            if (!string.IsNullOrEmpty(sNF))
                sNF = sNF.PadLeft(9, '0');

            if (!string.IsNullOrEmpty(sRV))
                sRV = sRV.PadLeft(8, '0');
            #region "RecriarXML"
            if (autorizadora)
            {
                try
                {
                    // A failed regional-settings check stops the run with code 9022 before any
                    // query runs.
                    if (!Util.RegionalWindowsOptions(""))
                    {
                        ((dynamic)objRetorno).cStat = 9022;
                        ((dynamic)objRetorno).xMotivo = "Configuração de opção regional incorreta";
                        strErros = ((dynamic)objRetorno).xMotivo;
                        if (bMSG == true)
                            MessageBox.Show(strErros);
                        Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criado - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        return false;
                    }

                    // The base directory holds both the temporary files and the Recriar_XML output
                    // folder named in the final message.
                    string sCaminho = clsGeralBM.RetornaDiretorioBase();
                    // Builds the sale selection query into msql from the padded filters and ID.
                    // strCSQLLogVenda is overwritten later for each row.
                    Filtros_WSLinearArqs(sLoja, sCaixa, sSerie, sNF, sRV, sDataInicio, sDataFinal, ID, out msql, out strCSQLLogVenda);

                    Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " iniciando recriação csql = " + msql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                    objdtVendas = BaseModel.ExecutaQueryDT(msql);
                    // The company is looked up only after the sale query. Because of that, an
                    // empty result reports 9014 even when the company is also missing.
                    mEmpresa = Empresa.LocalizarPorCodigo(Convert.ToInt32(sLoja));
                    if (objdtVendas != null && objdtVendas.Rows.Count == 0)
                    {
                        ((dynamic)objRetorno).cStat = 9014;
                        ((dynamic)objRetorno).xMotivo = "Recriar XML - Sem registro na tabela do CydeRo ou com inconsistencia";
                        strErros = ((dynamic)objRetorno).xMotivo;

                        if (objdtVendas != null)
                        {
                            objdtVendas.Dispose();
                        }
                        if (bMSG == true)
                            MessageBox.Show(strErros);
                        Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criado - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        return false;
                    }

                    if (mEmpresa == null)
                    {
                        ((dynamic)objRetorno).cStat = 9017;
                        ((dynamic)objRetorno).xMotivo = "Recriar XML - Não foi possível localizar a empresa";
                        strErros = ((dynamic)objRetorno).xMotivo;
                        if (bMSG == true)
                            MessageBox.Show(strErros);
                        Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criado - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        return false;
                    }

                    // Each sale row is handled on its own. A row that passes the stored-copy test
                    // below skips every database step that follows.
                    foreach (DataRow rowVendas in objdtVendas.Rows)
                    {
                        // 04/01/2024 - Inclusão verificação XMLNFCe no banco de dados (se o XML estiver íntegro executa somente add o protocolo, caso contrário regera o XML)
                        if (!ignorarXMLBanco
                            && !string.IsNullOrEmpty(rowVendas["XMLNFCE"].ToString())
                            && Convert.ToInt16(rowVendas["status_arq"]) != 3 // ignora o registro se tiver inconsistencia 
                            && Convert.ToInt16(rowVendas["status_arq"]) != 5 // ignora se o arquivo estiver com status de inutilizado
                            && Convert.ToInt16(rowVendas["status_arq"]) != 9 // JA CANCELADA ANTERIORMENTE
                            )
                        {
                            // Stored copies with status 3, 5 or 9 are never reused and always go
                            // through the rebuild. The same applies to every row when
                            // ignorarXMLBanco is set.
                            string xmlNFCe = Util.RetornaStringFromBase64(rowVendas["XMLNFCE"].ToString());
                            bool xmlBancoValido;
                            try
                            {
                                XMLDoc.LoadXml(xmlNFCe);
                                // Both checks must pass. A parse error counts as an invalid copy
                                // and falls through to the rebuild, while any other exception goes
                                // to the general handler below.
                                xmlBancoValido = Util.VerificarAssinaturaXML(XMLDoc, CodigoModelo.NFCe) && Util.VerificarProtocoloXML(WSStatus.Autorizacao, XMLDoc, CodigoModelo.NFCe);
                            }
                            catch (XmlException)
                            {
                                xmlBancoValido = false;
                            }
                            if (xmlBancoValido)
                            {
                                Util.ValidaPath(System.IO.Path.GetDirectoryName(PathFile));
                                Util.SalvarXML(xmlNFCe, PathFile);
                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " xml banco: " + xmlNFCe, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                                // A sale row with a valid stored copy needs no rebuild, and the
                                // later rows are processed.
                                continue;
                            }
                        }

                        // All running totals are declared inside the loop, so each sale starts
                        // from zero. The two ICMS exemption totals are declared outside the loop,
                        // so they are reset explicitly below.
                        decimal deTotalProdutos = 0, deTotalDesconto = 0, deTotalAcrescimo = 0, deTributoIBPT_Item = 0, deTributoIBPT_S = 0, deTributoIBPT_F = 0, deTributoIBPT_E = 0
                            , deValItem = 0, deTotalBaseIcms = 0, deTotalValorIcms = 0, deTotalPis = 0, deTotalCofins = 0, deTotalNota = 0, deVlTotalTrib = 0
                            , deCCreditoTotal = 0, deLiqFinais = 0, deValFinaisTotaliza = 0
                            , deTributoIBPT_S_Percentual = 0, deTributoIBPT_F_Percentual = 0, deTributoIBPT_E_Percentual = 0, nTotPagLogFin = 0;

                        string sCfopItem = "", sPISST = "", sData = "", sHora = "", var_nomeOperador = "", sTZH = "", var_cfop = "", var_cfopStr = "";

                        int iTpEmissao = 0;
                        int iIdEan = 0;

                        decimal deValTotDinheiroFinais = 0, deQtdItem = 0, deValUnitItem = 0, deValBrutoItem = 0, deAliqIcmsItem = 0, deAliqIcmsStItem = 0, deTotalFrete = 0;

                        clsDadosDest dadosDest = new clsDadosDest();

                        deTotalBaseDesoneradoIcms = 0;
                        deTotalIcmsDesonerado = 0;

                        // Sets msql to this sale's payment query and strCSQLLogVenda to the filter
                        // that the validation and Fiscal helpers reuse.
                        Filtros_LogVenda(sLoja, sDataInicio, sDataFinal, out msql, out strCSQLLogVenda, rowVendas);

                        // 30/10/2021 - Inserida validação de operação do log venda e log fin para recriar XML e CCE
                        if (ValidaLogVendaLogFin(sLoja, strCSQLLogVenda, rowVendas))
                        {
                            ((dynamic)objRetorno).cStat = 9020;
                            ((dynamic)objRetorno).xMotivo = "Recriar XML - Divergência entre LogVenda X LogFin";
                            strErros = ((dynamic)objRetorno).xMotivo;
                            if (bMSG == true)
                                MessageBox.Show(strErros);
                            // With visualizarExportar set, the row is not abandoned. If the
                            // payment query below finds rows, the gate is reopened and the XML is
                            // still built.
                            autorizadora = false;
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros + ", csql = " + msql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            // 30/08/2021 - inclui opção de reenviar XML na tabela logvenda/logfin
                            if (!visualizarExportar)
                                return false;
                        }


                        // The query result is used only for its last row's date and time. The
                        // table is disposed right after and queried again for the payment section.
                        objpagamentos = BaseModel.ExecutaQueryDT(msql);
                        if (objpagamentos == null || objpagamentos.Rows.Count == 0)
                        {
                            ((dynamic)objRetorno).cStat = 9015;
                            ((dynamic)objRetorno).xMotivo = "Recriar XML - Sem registro na tabela de venda ou com inconsistencia";
                            strErros = ((dynamic)objRetorno).xMotivo;

                            if (objpagamentos != null)
                            {
                                objpagamentos.Dispose();
                            }
                            if (bMSG == true)
                                MessageBox.Show(strErros);
                            autorizadora = false;
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros + ", csql = " + msql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            // 30/08/2021 - inclui opção de reenviar XML na tabela logvenda/logfin
                            if (!visualizarExportar)
                                return false;
                        }
                        else
                        {
                            foreach (DataRow rowPagamento in objpagamentos.Rows)
                            {
                                // rowPagamento["hora"] is already a string, and String.Format
                                // ignores the time pattern for strings. sHora is therefore the
                                // stored text exactly as the database returned it.
                                sData = Convert.ToDateTime(rowPagamento["data"]).ToString("yyyy-MM-dd");
                                sHora = String.Format("{0:HH:mm:ss}", rowPagamento["hora"].ToString());
                                autorizadora = true;
                            }
                        }
                        if (objpagamentos != null)
                        {
                            objpagamentos.Dispose();
                        }

                        if (autorizadora)
                        {
                            #region "Identificacao"
                            // When no payment row set the date, the sale row's own date is used
                            // for the identification block.
                            if (sData.Equals(""))
                            {
                                sData = Convert.ToDateTime(rowVendas["data"]).ToString("yyyy-MM-dd");
                            }

                            // This is the local time-zone offset on the sale date. For example, an
                            // offset of minus three hours prints as "-03:00:00", and the first six
                            // characters give "-03:00".
                            sTZH = TimeZone.CurrentTimeZone.GetUtcOffset(Convert.ToDateTime(String.Format("{0:yyyy-MM-dd}", rowVendas["data"].ToString()))).ToString();
                            sTZH = sTZH.Substring(0, 6);

                            iTpEmissao = RetornarTipoEmissao(rowVendas);

                            chv_nfce = rowVendas["chaveNFe"].ToString();

                            Util.CriarLog("Teste => chv_nfce : " + chv_nfce, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                            // VerificarChaveAcesso can replace both the key and the output path by
                            // ref. Everything written afterwards uses the values it leaves.
                            VerificarChaveAcesso(ref chv_nfce, sLoja, sDataInicio, ref PathFile, ref msql, rowVendas, iTpEmissao);

                            // The collect-and-wait before the delete lets finalizers release any
                            // handle still open on a file with the same name left by an earlier
                            // run.
                            sNomeArqTemp = sCaminho + "\\" + @"xmlrec" + random.Next(1, 500000000) + ".tmp";
                            if (System.IO.File.Exists(sNomeArqTemp))
                            {
                                System.GC.Collect();
                                System.GC.WaitForPendingFinalizers();
                                System.IO.File.Delete(sNomeArqTemp);
                            }

                            // A null encoding makes XmlTextWriter write UTF-8. NFe and infNFe are
                            // opened here, and the product, tax and payment helpers close their
                            // own elements later.
                            XmlTextWriter xmlFile = new XmlTextWriter(sNomeArqTemp, null);
                            xmlFile.WriteStartDocument();
                            xmlFile.WriteStartElement("NFe");
                            xmlFile.WriteStartElement("infNFe");
                            ValidarRejeicao(ref chv_nfce, sLoja, sDataInicio, ref PathFile, mEmpresa, ref msql, rowVendas, xmlFile);

                            // versao has to be written while infNFe has no content yet. If
                            // ValidarRejeicao wrote a child element before this point,
                            // XmlTextWriter would throw when the attribute is written.
                            xmlFile.WriteAttributeString("versao", sVersaoLayout);

                            // The delivery flag shapes the identification, recipient, item query
                            // and transport sections, so it is computed once per sale.
                            TemDelivery = HasDelivery(rowVendas, sData);

                            Identificacao(chv_nfce, sVersaoLayout, iTPAmb, mEmpresa, sTipoVerificaRecibo
                                , rowVendas, sHora, sTZH, iTpEmissao, xmlFile, ref sRV, TemDelivery);
                            #endregion
                            #region "Emitente"

                            Emitente(mEmpresa, xmlFile);

                            #endregion
                            #region "Destinatario"

                            // Destinatario can replace objpagamentos, objDados, msql and
                            // sDestinatario by ref. objDados later reaches Pagamento, and
                            // dadosDest reaches InformacaoAdicional.
                            Destinatario(iTPAmb, ref objpagamentos, ref objDados, mEmpresa
                                , ref msql, ref sDestinatario
                                , rowVendas, dadosDest, xmlFile, TemDelivery);


                            #endregion
                            #region "AutXML"

                            AutXML(mEmpresa, xmlFile);

                            #endregion
                            #region "Detalhamento"
                            // Outputs the statement that fills the work table, the table name and
                            // the pricing flag. The table name is kept outside the loop, so the
                            // cleanup after the loop drops only the last one used.
                            Filtros_Detalhamento(sLoja, out msql, out strCSQLLogVenda, out tabProdTemp, out boolPrecificacao
                                                , rowVendas, sData, TemDelivery);

                            // This statement fills the work table named in tabProdTemp for this sale.
                            // The pause gives it a second before the select reads it back. Every
                            // exit path after this point drops that table again.
                            BaseModel.ExecutaQuery(msql);
                            Thread.Sleep(1000);

                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " inserindo registro de produtos csql = " + msql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                            // Items are read back from the work table, not from the sale query.
                            msql = "select * from " + tabProdTemp;
                            objItens = BaseModel.ExecutaQueryDT(msql);
                            //Itens da nota fiscal
                            if (objItens != null && objItens.Rows.Count > 0)
                            {
                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " quantidade de itens: " + objItens.Rows.Count.ToString(), "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                                // The item helpers run in a fixed order and share open XML
                                // elements. The WriteEndElement calls close whatever element is
                                // currently open, so an extra or missing close in any helper
                                // shifts every later element.
                                foreach (DataRow rowItens in objItens.Rows)
                                {
                                    int iICMSST = 0;
                                    decimal deVlrPauta = 0;
                                    decimal deVlrICMSST = 0;
                                    int iTipoPisCofins = 0;
                                    bool boolDesoneradoPorBase = false;
                                    // The date, time and operator name come from the first item
                                    // only if they are still empty. The operator lookup therefore
                                    // runs at most once per sale row.
                                    if (string.IsNullOrEmpty(sData))
                                    {
                                        sData = Convert.ToDateTime(rowItens["data"]).ToString("yyyy-MM-dd");
                                    }
                                    if (string.IsNullOrEmpty(sHora))
                                    {
                                        sHora = String.Format("{0:HH:mm:ss}", rowItens["hora"].ToString());
                                    }

                                    if (string.IsNullOrEmpty(var_nomeOperador))
                                    {
                                        var_nomeOperador = EvneNex.DB.DBHelper.LerNome("operador", "numero = " + rowItens["operador"].ToString(), "nome");
                                    }

                                    // var_cProd is threaded by ref through the EAN, description
                                    // and tax helpers, so each one sees the value the previous one
                                    // left.
                                    Detalhamento_Codigo(sTipoVerificaRecibo, ref iIdEan, xmlFile, rowItens);

                                    Detalhamento_EAN(sVersaoLayout, ref var_cProd, xmlFile, rowItens);

                                    Detalhamento_Descricao(iTPAmb, ref var_cProd, iTamDesc, boolForcarRecriacao, xmlFile, rowItens);

                                    // exceptionTrbIpiItens and boolTpNFSaidaItens are declared
                                    // outside the loop. Whatever Fiscal sets for one item carries
                                    // over to later items and later sales, and the ICMS helper
                                    // reads boolTpNFSaidaItens.
                                    Detalhamento_Fiscal(sLoja, mEmpresa, ref exceptionTrbIpiItens, ref boolTpNFSaidaItens
                                        , ref msql, strCSQLLogVenda
                                        , rowVendas, ref sCfopItem, out var_cfop, out var_cfopStr, ref iICMSST
                                        , out deAliqIcmsItem, out deAliqIcmsStItem, xmlFile, rowItens, ref deVlrPauta
                                        , ref deVlrICMSST
                                        , ref mCFOPRecriarXML,
                                         out boolDesoneradoPorBase);

                                    // Adds the item value to deTotalProdutos. It also returns the
                                    // quantity and the unit and gross values that the tax, ICMS
                                    // and PIS/COFINS helpers use.
                                    Detalhamento_Precificacao(boolPrecificacao, ref deTotalProdutos, out deValItem
                                        , out deQtdItem, out deValUnitItem, out deValBrutoItem
                                        , xmlFile, rowItens);

                                    Detalhamento_Tributacao(sVersaoLayout, ref var_cProd, deQtdItem, deValUnitItem, xmlFile, rowItens);

                                    Detalhamento_Frete(ref deTotalFrete, xmlFile, rowItens);

                                    Detalhamento_DescontoAcrescimo(ref deTotalDesconto, ref deTotalAcrescimo, xmlFile, rowItens);

                                    Detalhamento_IndiceTotalizacao(xmlFile);

                                    Detalhamento_Combustivel(xmlFile, rowItens, mEmpresa);

                                    // Closes the element the product helpers share, before the tax
                                    // helpers start writing.
                                    xmlFile.WriteEndElement();

                                    // The three IBPT amounts are added across all items, while the
                                    // percentages keep only the last item's values.
                                    Detalhamento_Imposto_IBPT(out deTributoIBPT_Item, ref deTributoIBPT_S, ref deTributoIBPT_F, ref deTributoIBPT_E
                                            , out deTributoIBPT_S_Percentual, out deTributoIBPT_F_Percentual, out deTributoIBPT_E_Percentual,
                                            xmlFile, rowItens);

                                    // Can change deValItem by ref before PIS/COFINS reads it. It
                                    // adds to this sale's ICMS base, ICMS value and exemption
                                    // totals.
                                    Detalhamento_Imposto_ICMS(sVersaoLayout, boolTpNFSaidaItens, ref deTotalBaseDesoneradoIcms, ref deTotalIcmsDesonerado
                                       , ref deValItem, ref deTotalBaseIcms, ref deTotalValorIcms, iICMSST
                                       , deValUnitItem, deValBrutoItem, deAliqIcmsItem
                                       , xmlFile, rowItens, deVlrPauta, deVlrICMSST, mEmpresa);

                                    Detalhamento_Imposto_PISCOFINS(ref deValItem, ref deTotalPis, ref deTotalCofins, deQtdItem
                                        , deValUnitItem, xmlFile, rowItens, ref iTipoPisCofins, cValorExcIcms, sLoja, sCfopItem);

                                    // sPISST is cleared for every item and then passed to
                                    // InformacaoAdicional and ProtocolarAssinarXML by ref.
                                    sPISST = "";

                                    Detalhamento_InformacaoAdicionalProduto(sPISST, xmlFile);

                                    //</det>
                                    xmlFile.WriteEndElement();
                                    xmlFile.WriteEndElement();
                                }
                            }
                            else
                            {
                                ((dynamic)objRetorno).cStat = 9015;
                                ((dynamic)objRetorno).xMotivo = "Recriar XML - Sem registro na tabela de venda ou com inconsistencia";
                                // A sale with no items ends the whole call, not just this row.
                                // Rows after it are never processed.
                                strErros = ((dynamic)objRetorno).xMotivo;

                                if (objItens != null)
                                {
                                    objItens.Dispose();
                                }
                                if (objpagamentos != null)
                                {
                                    objpagamentos.Dispose();
                                }
                                if (objdtVendas != null)
                                {
                                    objdtVendas.Dispose();
                                }
                                if (xmlFile != null)
                                {
                                    xmlFile.Dispose();
                                }
                                msql = "drop table if exists " + tabProdTemp;
                                BaseModel.ExecutaQuery(msql);
                                if (bMSG == true)
                                    MessageBox.Show(strErros);
                                autorizadora = false;


                                if (System.IO.File.Exists(sNomeArqTemp))
                                {
                                    System.GC.Collect();
                                    System.GC.WaitForPendingFinalizers();
                                    System.IO.File.Delete(sNomeArqTemp);
                                }

                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                                return false;
                            }
                            // Disposed only on the success path; the no-item branch above disposes
                            // it before returning.
                            objItens.Dispose();
                            #endregion
                            #region "Total"

                            // Works out deTotalNota by ref from the item sums. The payment balance
                            // check and Pagamento both depend on it.
                            Totalizacao(sVersaoLayout, deTotalIcmsDesonerado, deTotalProdutos, deTotalDesconto, deTotalAcrescimo
                                , deTributoIBPT_S, deTributoIBPT_F, deTributoIBPT_E, deTotalBaseIcms, deTotalValorIcms
                                , deTotalPis, deTotalCofins, deVlTotalTrib, xmlFile, ref deTotalNota, deTotalFrete);

                            #endregion
                            #region "Transportadora"
                            Transportadora(xmlFile, mEmpresa, TemDelivery);

                            #endregion
                            #region "Pagamento"

                            Filtros_Pagamento(sLoja, out msql, out strCSQLLogVenda, rowVendas, sData);
                            objpagamentos = BaseModel.ExecutaQueryDT(msql);
                            foreach (DataRow pagamentos in objpagamentos.Rows)
                            {
                                // Every payment row must have a numeric valorliq, or the
                                // conversion throws into the general handler.
                                nTotPagLogFin = nTotPagLogFin + Convert.ToDecimal(pagamentos["valorliq"].ToString());
                            }
                            // For example, a note of 50.00 with payments of 49.99 leaves 0.01,
                            // which is kept. Payments of 49.00 leave 1.00, which is over the
                            // tolerance, so 0 is passed instead.
                            nRecTot = deTotalNota - nTotPagLogFin;
                            //01/07/2019 - Colocado valor absoluto para verificação do balanço - Como a nota tem 2 decimais, decidi pelo valor -0.02 a 0.02 como aceitável
                            nRecTotAbs = Math.Abs(nRecTot);
                            if (nRecTotAbs > 0.02m)
                                nRecTot = 0;

                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " inserindo registro de pagamento. csql = " + msql, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                            // Pagamento adds to these by ref, and they then feed the additional
                            // information text.
                            deLiqFinais = 0;
                            deCCreditoTotal = 0;

                            if (objpagamentos != null && objpagamentos.Rows.Count > 0)
                            {
                                // Writes the payment group from the rows just read. It also
                                // receives the recipient data from Destinatario and the rounding
                                // remainder worked out above.
                                Pagamento(sVersaoLayout, ref var_cProd, ref var_cOper,
                                     objpagamentos, ref objpagamento, objDados
                                    , ref msql, ref strCSQLLogVenda, rowVendas
                                    , deTotalNota, ref deCCreditoTotal, ref deLiqFinais, ref deValFinaisTotaliza
                                    , ref deValTotDinheiroFinais, xmlFile, ref objitem, nRecTot);
                            }
                            else
                            {
                                ((dynamic)objRetorno).cStat = 9021;
                                ((dynamic)objRetorno).xMotivo = "Recriar XML - Sem registro na tabela de pagamento ou com inconsistencia";
                                strErros = ((dynamic)objRetorno).xMotivo;

                                if (objpagamentos != null)
                                {
                                    objpagamentos.Dispose();
                                }
                                if (objdtVendas != null)
                                {
                                    objdtVendas.Dispose();
                                }
                                msql = "drop table if exists " + tabProdTemp;
                                BaseModel.ExecutaQuery(msql);
                                if (bMSG == true)
                                    MessageBox.Show(strErros);

                                Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " não criada - " + strErros, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);

                                if (xmlFile != null)
                                {
                                    xmlFile.Dispose();
                                }
                                autorizadora = false;
                                if (System.IO.File.Exists(sNomeArqTemp))
                                {
                                    System.GC.Collect();
                                    System.GC.WaitForPendingFinalizers();
                                    System.IO.File.Delete(sNomeArqTemp);
                                }
                                return false;
                            }

                            // These are class fields rather than locals. The group is written
                            // unless the name is empty or the CNPJ is exactly ten spaces, so an
                            // empty CNPJ still produces it.
                            if (nNomIntegracao != "" && intPagCnpj != "          ")
                            {
                                xmlFile.WriteStartElement("infIntermed");
                                xmlFile.WriteElementString("CNPJ", intPagCnpj);
                                xmlFile.WriteElementString("idCadIntTran", intPagUsuario);
                                xmlFile.WriteEndElement();
                            }

                            if (sData.Equals(""))
                            {
                                // DateTime.Now.Date has no time part, so the fallback hour below
                                // is always "00:00". This fallback date uses slashes, unlike the
                                // dash format used elsewhere.
                                sData = Convert.ToDateTime(DateTime.Now.Date).ToString("yyyy/MM/dd");
                            }
                            if (sHora.Equals(""))
                            {
                                sHora = Convert.ToDateTime(DateTime.Now.Date).ToString("HH:mm");
                            }

                            // Receives the totals, operator name and recipient data gathered
                            // above. It can also change sPISST before signing.
                            InformacaoAdicional(
                                sCaixa, deTotalProdutos, deTributoIBPT_S, deTributoIBPT_F, deTributoIBPT_E, deTotalNota, deVlTotalTrib, deCCreditoTotal,
                                deLiqFinais, sData, sHora, var_nomeOperador, dadosDest, sRV, xmlFile,
                                ref sPISST);
                            #endregion

                            // The daily folder is named from today's date in ddMMyy format, which
                            // matches the path shown in the closing message.
                            if (!Directory.Exists(sCaminho + "\\" + @"Recriar_XML\" + Convert.ToDateTime(DateTime.Now.Date).ToString("ddMMyy")))
                            {
                                Directory.CreateDirectory(sCaminho + "\\" + @"Recriar_XML\" + Convert.ToDateTime(DateTime.Now.Date).ToString("ddMMyy"));
                            }

                            Util.ValidaPath(System.IO.Path.GetDirectoryName(PathFile));

                            // Any earlier file at the target path is removed before the rebuilt
                            // document is written there.
                            if (System.IO.File.Exists(PathFile))
                            {
                                System.IO.File.Delete(PathFile);
                            }

                            // Receives the temporary file name, not the writer. The log below
                            // records XMLDoc.InnerXml as it stands after this call.
                            ProtocolarAssinarXML(sLoja, sVersaoLayout, PathFile, Str_xmlProt, XMLDoc, mEmpresa, sNomeArqTemp, ref sPISST);
                            Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " recriado com sucesso, arquivo: " + PathFile + " xml: " + XMLDoc.InnerXml, "clsRecriar", "RecriarXMLMYSQL", false, false, false, false, TipoLog.WSlinear);
                        }
                    }
                    // After the loop only the sale table is still open here, since the payment and
                    // item tables were disposed inside the loop.
                    if (objdtVendas != null)
                    {
                        objdtVendas.Dispose();
                    }
                    if (bMSG == true)
                        MessageBox.Show("O Processamento foi finalizado. Os arquivos foram gerados em " + sCaminho + "\\" + @"Recriar_XML\" + DateTime.Now.Date.ToString("ddMMyy") + "\\");

                    Util.CriarLog("RV: " + sRV + " / NF: " + sNF + " foi recriado com sucesso!");

                    // Without a rebuilt row (only stored copies) there is no temporary file or
                    // work table.
                    if (!string.IsNullOrEmpty(sNomeArqTemp))
                        Util.ValidaPath(System.IO.Path.GetDirectoryName(sNomeArqTemp));
                    if (System.IO.File.Exists(sNomeArqTemp))
                    {
                        System.GC.Collect();
                        System.GC.WaitForPendingFinalizers();
                        System.IO.File.Delete(sNomeArqTemp);
                    }
                    msql = "drop table if exists " + tabProdTemp;
                    // The drop is skipped when no row reached the item query, because the table
                    // name is still empty.
                    if (!string.IsNullOrEmpty(tabProdTemp))
                        BaseModel.ExecutaQuery(msql);
                    return true;

                }
                catch (Exception ex)
                {
                    // The stack trace is logged with a different flag than the other log calls. A
                    // reason already set by an earlier check is kept instead of the exception
                    // message.
                    Util.CriarLog("Falha ao recriar XML: " + ex.Message + " / " + ex.StackTrace, "clsRecriar", "RecriarXMLMYSQL", false, true, false, false, TipoLog.WSlinear);
                    if (string.IsNullOrEmpty(strErros))
                        strErros = ex.Message;

                    ((dynamic)objRetorno).cStat = 9999;
                    ((dynamic)objRetorno).xMotivo = "Falha ao recriar XML: " + strErros;
                    strErros = ((dynamic)objRetorno).xMotivo;

                    if (!string.IsNullOrEmpty(sNomeArqTemp))
                        Util.ValidaPath(System.IO.Path.GetDirectoryName(sNomeArqTemp));

                    // The same collect-and-wait step as above, so a writer left open by the failed
                    // row does not block the delete.
                    if (System.IO.File.Exists(sNomeArqTemp))
                    {
                        System.GC.Collect();
                        System.GC.WaitForPendingFinalizers();
                        System.IO.File.Delete(sNomeArqTemp);
                    }
                    msql = "drop table if exists " + tabProdTemp;
                    BaseModel.ExecutaQuery(msql);
                    if (bMSG == true)
                        MessageBox.Show("Ocorreu uma falha ao recriar arquivo: " + ex.Message);
                    return false;
                }
            }
            else
            {
                // Reached only when the month check cleared the gate. The date message, if
                // enabled, has already been shown and objRetorno carries no code.
                return false;
            }
            #endregion
        }
        #endregion
    }
}
