/*
 * Records fiscal XML results (authorisations, cancellation events, voided number ranges,
 * contingency issues and denials) into per-branch, per-month log tables and their trib, pis and
 * rtc child tables. Processar_NFCe packs its arguments into a seven-string list, and
 * ProcessarXMLLogs reads that list by position, either on a new thread or inline. ProcessarXMLLogs
 * maps the kind number to TipoXML, deserialises the XML with fallback wrappers and resolves the
 * branch from the emitter CNPJ. It hands cancellations to ProcessarCancelamento and voided ranges
 * to ProcessarInutilizacao. An authorisation writes its header through LogCFe.Gravar, stages one
 * row per item in a temporary table, copies those rows into trib and pis, calls GravarLogRtc, and
 * is retried for up to four attempts until the header has matching pis and trib rows. The instance
 * field csql holds each statement being built and is overwritten by every method that builds one;
 * the static helpers keep no state.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Linq.Expressions;
using System.Xml;
using System.IO;
using System.Threading;
using System.Globalization;
using System.Runtime.InteropServices;


namespace TaltaBex
{
    // Inicio da classe ProcessamentosNFCE -----------------------------------------------------------------
    public class ProcessamentosNFCe
    {
        // Constructors -----------------------------------------------------------------
        public ProcessamentosNFCe()
        {
            // Reads the nomebanco key of the Settings section through ParametroINI, with the third
            // argument as its fallback, into cNomeBanco. The path constructor below skips this
            // call, so an instance built that way keeps cNomeBanco empty.
            cNomeBanco = TaltaBex.Model.clsGeralProcXml.ParametroINI("Settings", "nomebanco", "velrivel");
        }
        /// <summary>
        /// Stores the given path in _PathFilename only; no settings are read, and the other fields
        /// keep their initialisers.
        /// </summary>
        public ProcessamentosNFCe(string PathFilename)
        {
            _PathFilename = PathFilename;
        }

        // Propriedades -----------------------------------------------------------------
        private bool bItensNFE = false;
        public string _PathFilename { get; set; }
        /// <summary>
        /// Scratch holder for the statement being built. ProcessarCancelamento,
        /// InserirRegistroLogCfeCancelamento and ProcessarXMLLogs assign it before each query, so
        /// after a call it holds only the last statement that call built.
        /// </summary>
        private string csql = "";
        /// <summary>
        /// Selects how ProcessarXMLLogs fills the trib table. True copies one row per item from the
        /// temporary table; false groups rows by CST_ICMS, CFOP and ALIQ_ICMS with summed values.
        /// The cancellation, authorisation and contingency branches and ProcessarInutilizacao set
        /// it to true.
        /// </summary>
        private bool bDF = true;
        private string cNomeBanco = "";

        /* ENUMERADOR DOS TIPOS DE XML */
        public enum TipoXML { protNFe, InutNFe, CancNFe, ContNFe, DenegNFe,
            // Names the callers use for the same five kinds; the sale kinds after them fall to the
            // protNFe default of ProcessarXMLLogs.
            NFCe = protNFe, NFCeNormal = protNFe, retAutoriza = protNFe, NFe = protNFe,
            retInutNFe = InutNFe, Inutilizacao = InutNFe, Cancelamento = CancNFe,
            NFCeDeAlguemContingencia = ContNFe, Denegado = DenegNFe, Denegacao = DenegNFe, Pendente = protNFe,
            /// <summary>
            /// Pre_Venda is pinned to 5, so Venda_SEFAZ, Customizar and SAT take 6, 7 and 8. All
            /// four lie outside the 0-4 range that the switch in ProcessarXMLLogs recognises.
            /// </summary>
            Pre_Venda = 5, Venda_SEFAZ, Customizar, SAT };
        /// <summary>
        /// Generator for TabelaTemporaria's name suffixes, created once per instance and reused by
        /// every call on it.
        /// </summary>
        Random random = new Random();        

        public static bool ValidarTotaisNFCe(string strXML)
        {
            // Deserialises the text into infNFe and applies the total checks below.
            // Deserialisation runs outside the private overload's try block, so anything it throws
            // reaches the caller instead of becoming false.
            return ValidarTotaisNFCe(LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Informacoes.infNFe>(strXML));
        }

        /// <summary>
        /// Returns true only when four equalities hold, each compared as FormatABNT text. Every
        /// item's qCom times vUnCom must match its vProd, and the item vProd values must sum to
        /// ICMSTot.vProd. vProd plus vOutro, vFrete and vSeg minus vDesc must match vNF, and
        /// payments minus change must also match vNF. The first mismatch returns false at once, and
        /// any exception, such as a missing pag or total group, also yields false.
        /// </summary>
        private static bool ValidarTotaisNFCe(LinearEstruturaXML.NFE.BaseNF.Informacoes.infNFe infNFCe)
        {
            try
            {
                decimal valItens = 0;
                decimal valTotalPag = 0;
                decimal val;

                // Example: qCom 3 and vUnCom 1.50 give 4.50, which must format like the item's
                // vProd of 4.50; only then is vProd added to valItens. That sum starts at 0, so a
                // document with no items sums to 0.
                foreach (var item in infNFCe.det)
                {
                    val = (Convert.ToDecimal(item.prod.qCom) * Convert.ToDecimal(item.prod.vUnCom));
                    // Both sides pass through FormatABNT before comparison, so two values count as
                    // equal whenever they format to the same text.
                    if (EvneNex.Util.FormatABNT(val.ToString()) == EvneNex.Util.FormatABNT(Convert.ToDecimal(item.prod.vProd).ToString()))
                    {
                        valItens = (valItens + Convert.ToDecimal(item.prod.vProd));
                    }
                    else
                    {
                        return false;
                    }
                }

                // Sums every payment line, then subtracts the change in vTroco. Paying 50.00 with
                // 7.30 change leaves 42.70, which must match vNF in the last check.
                foreach (var item in infNFCe.pag.detPag)
                {
                    valTotalPag += Convert.ToDecimal(item.vPag);
                }
                valTotalPag -= Convert.ToDecimal(infNFCe.pag.vTroco);

                if (EvneNex.Util.FormatABNT(valItens.ToString()) != EvneNex.Util.FormatABNT(Convert.ToDecimal(infNFCe.total.ICMSTot.vProd).ToString()))
                {
                    return false;
                }

                // Example: vProd 100.00 + vOutro 2.00 + vFrete 5.00 + vSeg 0 − vDesc 10.00 =
                // 97.00, which must format the same as vNF.
                if (EvneNex.Util.FormatABNT((Convert.ToDecimal(infNFCe.total.ICMSTot.vProd) + Convert.ToDecimal(infNFCe.total.ICMSTot.vOutro) + Convert.ToDecimal(infNFCe.total.ICMSTot.vFrete) + Convert.ToDecimal(infNFCe.total.ICMSTot.vSeg) - Convert.ToDecimal(infNFCe.total.ICMSTot.vDesc)).ToString()) != EvneNex.Util.FormatABNT(Convert.ToDecimal(infNFCe.total.ICMSTot.vNF).ToString()))
                {
                    return false;
                }

                if (EvneNex.Util.FormatABNT(valTotalPag.ToString()) != EvneNex.Util.FormatABNT(Convert.ToDecimal(infNFCe.total.ICMSTot.vNF).ToString()))
                {
                    return false;
                }

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Reports whether a document passes the product check tied to a rejection code. It
        /// resolves each item's internal product code, reads that product's es1_validancmWS rows
        /// for the branch, and returns false as soon as one item is flagged. Code 778 fails on a
        /// nonzero ncm, 806 on cest 1 or 2, and 611 on gtin 1 with ean_valido 0. Code 930 fails on
        /// an item carrying ICMS20, 40, 41 or 50 whose es1 row has an empty es1_beneficio. Any
        /// other code returns true, and exceptions are rethrown unchanged.
        /// </summary>
        public bool ValidarXML_NCM_CEST_GTIN(int CodRejeicao, string StrXML, int iFilial)
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                double numRes = 0;
                bool flag = false;
                LinearEstruturaXML.NFE.BaseNF.nfeProc nfeProc;
                XmlDocument XmlEnviNFe = new XmlDocument();

                // The input is first tried wrapped in an nfeProc element with version and
                // namespace attributes. When that yields no NFe, the text is loaded as it is, and
                // the same attributes are set on its own root instead.
                XmlEnviNFe.LoadXml("<nfeProc>" + StrXML + "</nfeProc>");
                XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlEnviNFe.InnerXml);
                if (nfeProc == null || nfeProc.NFe == null)
                {
                    XmlEnviNFe.LoadXml(StrXML);
                    XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                    XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                    nfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlEnviNFe.InnerXml);
                }

                flag = true;
                foreach (var item in nfeProc.NFe.infNFe.det)
                {
                    string cCodLJ = "";
                    double cCodPro;
                    // The starting product code is cProd read as a number; Convert.ToInt64 throws
                    // for a non-numeric cProd, and the handler below rethrows that.
                    cCodPro = Convert.ToInt64(item.prod.cProd);
                    // Without a GTIN, the barcode stored for es1_cod = cProd is read. For
                    // documents emitted on or before data_limite_proc_ant, that barcode becomes
                    // the product code; later documents keep cProd.
                    if(item.prod.cEAN.Trim() == "" || item.prod.cEAN == "SEM GTIN")
                    {
                        cCodLJ = EvneNex.DB.DBHelper.LerNome("es1a", "es1_cod = '" + EscaparSql(item.prod.cProd) + "'", "es1_codbarra", "C");
                        if (DateTime.Parse(nfeProc.NFe.infNFe.ide.dhEmi).Date <= DateTime.Parse(EvneNex.DB.DBHelper.LerNome("cydero_configuracoes", "1=1", "data_limite_proc_ant", "C")))
                        {
                            if (cCodLJ != "")
                                cCodPro = Convert.ToInt64(cCodLJ);
                        }
                    }
                    else if (!(double.TryParse(EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(item.prod.cEAN) + "'", "es1_cod", "C"), out cCodPro) && cCodPro!= 0))
                    {
                        double.TryParse(EvneNex.DB.DBHelper.LerNome("es1a", "abs(es1_codbarra) = '" + Convert.ToInt64(item.prod.cEAN) + "'", "es1_cod", "C"), out cCodPro);
                        if (cCodPro == 0)
                            cCodPro = Convert.ToInt64(item.prod.cProd);
                    }


                    numRes = Convert.ToInt64(cCodPro);
                    // One query per item, reading the product's rows for the branch; which columns
                    // matter depends on CodRejeicao.
                    DataTable dttemp = EvneNex.Model.BaseModel.ExecutaQueryDT("select * from es1_validancmWS where es1_empresa = " + iFilial + " and es1_cod = " + numRes);
                    if (dttemp != null)
                    {
                        foreach (DataRow dr in dttemp.Rows)
                        {
                            // ValidaNCM
                            if (CodRejeicao == 778)
                            {
                                if (Convert.ToInt64(dr["ncm"]) != 0) flag = false;
                            }
                            // Valida CEST
                            else if (CodRejeicao == 806)
                            {
                                if (Convert.ToInt64(dr["cest"]) == 1 || Convert.ToInt64(dr["cest"]) == 2) flag = false;
                            }
                            // Valida EAN
                            else if (CodRejeicao == 611)
                            {
                                if (Convert.ToInt32(dr["gtin"]) == 1 && Convert.ToInt32(dr["ean_valido"]) == 0) flag = false;
                            }
                        }

                        // The 930 check ignores the row values and looks only at the item's ICMS
                        // groups and at es1_beneficio for the product and branch.
                        if(CodRejeicao == 930)
                        {
                            if ((item.imposto.ICMS.ICMS20 != null || item.imposto.ICMS.ICMS40 != null || item.imposto.ICMS.ICMS41 != null || item.imposto.ICMS.ICMS50 != null))
                                if (EvneNex.DB.DBHelper.LerNome("es1", "es1_cod = " + numRes + " and es1_empresa = " + iFilial, "es1_beneficio") == "")
                                    flag = false;
                            break;
                        }

                        // The first flagged item ends the loop, so the result is false without
                        // reading the remaining items.
                        if(!flag)
                        {
                            break;
                        }
                    }

                }
                return flag;
            }
            catch(Exception)
            {
                throw;
            }
            
        }

        // Metodos -----------------------------------------------------------------
        [Obsolete("Método descontinuado. Utilize as implementações diretas da classe. EX ProcessarCancelamento(), ProcessarInutilizacao()")]
        public bool Processar_NFCe(string XmlNFCe, TipoXML tipoxml, long RV, int Filial, int Caixa, string data_mov = "", string cod_Sit = "00", bool Assincrono = true)
        {
            // Packs the arguments in the fixed order ProcessarXMLLogs reads by index: 0 RV, 1 XML,
            // 2 Filial, 3 Caixa, 4 data_mov, 5 kind as an integer, 6 cod_sit. With Assincrono the
            // worker runs on a new thread, and true comes back before it finishes, so true only
            // means the work was started. Failures inside the worker's try are logged there, not
            // returned.
            try
            {
                List<string> Parametros = new List<string>();
                Parametros.Add(RV.ToString());
                Parametros.Add(XmlNFCe);
                Parametros.Add(Filial.ToString());
                Parametros.Add(Caixa.ToString());
                Parametros.Add(data_mov);
                // The enum is stored as its number, so aliases collapse to their base kind:
                // Cancelamento becomes 2 and Denegacao 4. Pre_Venda's 5 matches no case in the
                // worker's switch and is handled as protNFe.
                Parametros.Add(Convert.ToInt32(tipoxml).ToString());
                Parametros.Add(cod_Sit);

                if (Assincrono)
                {
                    Thread T = new Thread(() => ProcessarXMLLogs(Parametros));
                    T.Start();
                }
                else
                {
                    ProcessarXMLLogs(Parametros);
                }

                return true;
            } // Fim try geral
            catch (Exception ex)
            {
                // Reached when building the list or starting the thread fails, or, when run
                // inline, when the worker's parameter conversions fail, since those sit outside
                // the worker's own try; the result is then false.
                TaltaBex.Model.clsGeralProcXml.CriarLog("Erro: " + ex.Message + "\n\r" + ex.StackTrace, "Processar_NFCe", "Processar_NFCe", false, false, false);
                return false;
            }
        }

        /// <summary>
        /// Marks a document as cancelled in the log table for the month encoded in its key. It
        /// first lets InserirRegistroLogCfeCancelamento add a header when parameters are given. It
        /// then sets cod_sit '02' and zeroes the amounts on the row with this chv_cfe, and deletes
        /// the trib and pis rows matched by that header's caixa, num_cfe, dt_doc and serie. When no
        /// header exists, the update matches nothing and no rows are deleted.
        /// </summary>
        public void ProcessarCancelamento(int loja, string chaveNfce, dynamic parametrosNFCe = null)
        {
            InserirRegistroLogCfeCancelamento(loja, chaveNfce, parametrosNFCe);

            // Characters 2-3 of the key give the year and 4-5 the month, built into a day-first
            // date string: a key starting 352403 gives '01/03/2024', selecting the March 2024
            // table. DateTime.Parse reads that string with the current culture.
            DateTime dt = DateTime.Parse("01/" + chaveNfce.Substring(4, 2) + "/20" + chaveNfce.Substring(2, 2));
            string logCFEAux = EvneNex.Services.NomesTabelaService.TabelaLogCfe(loja, dt);

            csql = "update " + logCFEAux + " lc ";
            csql += "set cod_sit = '02', vl_cfe = 0, vl_pis = 0, vl_cofins = 0, cnpj_cpf = '', vl_desc = 0, vl_merc = 0, vl_out_da = 0, vl_icms = 0, vl_pis_st = 0, vl_cofins_st = 0, bc_icms = 0, vl_fcp = 0, vl_frete = 0 where 1=1 ";
            csql = csql + " AND chv_cfe = '" + EscaparSql(chaveNfce) + "'";
            EvneNex.Util.CriarLog("Consulta Chave - atualizando tabela LogCFe - csql: " + csql, "WsNFCe", "ProcessarCydeRo");
            EvneNex.Model.BaseModel.ExecutaQuery(csql);
            csql = "select * from " + logCFEAux + " where chv_cfe ='" + EscaparSql(chaveNfce) + "'";
            List<TaltaBex.Model.LogCFe> lstlog = TaltaBex.Model.LogCFe.LocalizarPorQuery(csql);
            if (lstlog != null && lstlog.Count > 0)
            {
                // Child rows are matched on the stored header's fields rather than on the key,
                // with dt_doc normalised to yyyy-MM-dd.
                csql = "delete from " + logCFEAux + "trib where caixa = '" + string.Format(lstlog[0].caixa, "0:000") + "' and num_cfe = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'";
                EvneNex.Model.BaseModel.ExecutaQuery(csql);
                csql = "delete from " + logCFEAux + "pis where caixa = '" + string.Format(lstlog[0].caixa, "0:000") + "' and num_cfe = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'";
                EvneNex.Model.BaseModel.ExecutaQuery(csql);
            }
        }

        /// <summary>
        /// Adds a header row with cod_mod '65' and cod_sit '02' for a cancelled document missing
        /// from the month table. It takes caixa, num_nfce, data, serie, ChaveNFe, rv and datamov
        /// from the dynamic parameter object. A null object returns at once, and an existing row
        /// for chaveNfce leaves the table unchanged. Errors, including a missing member on the
        /// dynamic object, are only logged, so the caller still goes on to its update.
        /// </summary>
        public void InserirRegistroLogCfeCancelamento(int loja, string chaveNfce, dynamic parametrosNFCe = null)
        {
            try
            {
                if (parametrosNFCe == null) return;
                DateTime dt = DateTime.Parse("01/" + chaveNfce.Substring(4, 2) + "/20" + chaveNfce.Substring(2, 2));
                string logCFEAux = EvneNex.Services.NomesTabelaService.TabelaLogCfe(loja, dt);

                csql = "select * from " + logCFEAux + " where chv_cfe ='" + EscaparSql(chaveNfce) + "'";
                List<TaltaBex.Model.LogCFe> lstlog = TaltaBex.Model.LogCFe.LocalizarPorQuery(csql);
                // The lookup uses chaveNfce, but the inserted row takes parametrosNFCe.ChaveNFe.
                // ProcessarCancelamento's update finds the new row only when both carry the same
                // key.
                if (lstlog == null || lstlog.Count == 0)
                {
                    csql = "insert into " + logCFEAux + " (caixa, num_cfe, dt_doc, serie, cod_mod, cod_sit,chv_cfe, rv, dt_mov) Values ";
                    csql += string.Format("('{0}', '{1}', '{2}', '{3}', '65', '02', ",
                        EscaparSql(Convert.ToString(parametrosNFCe.caixa)),
                        EscaparSql(Convert.ToString(parametrosNFCe.num_nfce)),
                        EscaparSql(Convert.ToString(parametrosNFCe.data)),
                        EscaparSql(Convert.ToString(parametrosNFCe.serie)));
                    csql += string.Format("'{0}', '{1}', '{2}')",
                        EscaparSql(Convert.ToString(parametrosNFCe.ChaveNFe)),
                        EscaparSql(string.Format(Convert.ToString(parametrosNFCe.rv), "0:000")),
                        EscaparSql(Convert.ToString(parametrosNFCe.datamov)));

                    EvneNex.Model.BaseModel.ExecutaQuery(csql);

                    TaltaBex.Model.clsGeralProcXml.CriarLog(string.Format("Registro cancelado inserido na tabela {0}, chave: {1}",
                            logCFEAux, parametrosNFCe.ChaveNFe), "InserirRegistroLogCfeCancelamento", "ProcessamentosNFCe");
                }
            }
            catch (Exception e)
            {
                TaltaBex.Model.clsGeralProcXml.CriarLog("Erro: " + e.Message + "\n\r" + e.StackTrace, "InserirRegistroLogCfeCancelamento", "ProcessamentosNFCe");
            }
        }

        /// <summary>
        /// Processes one queued document, normally in a single pass: the final break leaves the
        /// loop. Only the completeness check for an authorisation sends it round again with
        /// continue, for up to four attempts. Each pass re-reads every value from Parametros, so a
        /// Filial, cod_sit or XML text changed during a failed attempt starts fresh. Early breaks
        /// stop the work without error; exceptions are logged, and once a header object exists the
        /// XML is saved for later processing.
        /// </summary>
        private void ProcessarXMLLogs(List<string> Parametros)
        {
            int nTentativas = 0;

            while (true)
            {
                nTentativas++;

                // These conversions run before the try below, so a malformed parameter escapes
                // this method instead of being logged here.
                long RV = Convert.ToInt64(Parametros[0]);
                var XmlNFCe = Parametros[1];
                var Filial = Convert.ToInt32(Parametros[2]);
                var Caixa = Convert.ToInt32(Parametros[3]);
                var data_mov = Parametros[4];
                var tipoxml = Convert.ToInt32(Parametros[5]);
                var cod_sit = Parametros[6];
                string verProc;
                // protNFe is the default kind, kept when the number in Parametros[5] matches no
                // case of the switch.
                TipoXML tp = TipoXML.protNFe;
                string nomeLogCfe = "";
                TaltaBex.Model.LogCFe logcfe = null;

                try
                {
                    // A fiscal closing for the branch on data_mov stops processing without a log
                    // entry; an empty data_mov skips this test.
                    if (!string.IsNullOrEmpty(data_mov) && EvneNex.Util.PossuiFechamentoFiscal(Filial, Convert.ToDateTime(data_mov), false))
                    {
                        break;
                    }

                    // When this check returns false, the document is dropped without a log entry.
                    if (!EvneNex.Util.RegionalWindowsOptions(""))
                    {
                        break;
                    }

                    EvneNex.Util.CriarLog(string.Format("#[RV {0}]# Iniciando processamento LogCfe {1}", RV, tipoxml), "", "");

                    // Determinar o Tipo do XML que será processado
                    switch (tipoxml)
                    {
                        case 0: tp = TipoXML.protNFe;
                            break;
                        case 1: tp = TipoXML.InutNFe;
                            break;
                        case 2: tp = TipoXML.CancNFe;
                            break;
                        case 3: tp = TipoXML.ContNFe;
                            break;
                        case 4: tp = TipoXML.DenegNFe;
                            break;
                    }


                    // Every attempt, retries included, waits 200 ms before reading the XML.
                    Thread.Sleep(200);

                    // A voiding result is read as procInutNFe. On failure, the XML declarations
                    // are stripped and the text is wrapped in a procInutNFe with an empty InutNFe,
                    // so a bare retInutNFe can still be deserialised. ProcessarInutilizacao opens
                    // its own connection, and none of the later kind branches or the completeness
                    // check apply to this kind.
                    if (tp == TipoXML.InutNFe)
                    {
                        LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe objproc;
                        try
                        {
                            objproc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe>(XmlNFCe);
                        }
                        catch (Exception)
                        {
                            XmlNFCe = XmlNFCe.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                            XmlNFCe = XmlNFCe.Replace("<?xml version=\"1.0\"?>", "");
                            XmlDocument XmlEnviNFe = new XmlDocument();

                            XmlEnviNFe.LoadXml("<procInutNFe><InutNFe/>" + XmlNFCe + "</procInutNFe>");
                            XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                            XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                            objproc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.procInutNFe>(XmlEnviNFe.InnerXml);
                        }
                        ProcessarInutilizacao(objproc.retInutNFe, Filial, Caixa, RV);
                    }

                    // One connection serves the authorisation and denial writes. It is disposed
                    // when each pass leaves this block, before a retry opens a new one.
                    using (var conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.MariaDB))
                    {
                        if (tp == TipoXML.CancNFe)
                        {

                            /// Inicio lógica cancelamento
                            XmlDocument xml = new XmlDocument();
                            // Text that is not well-formed XML fails here, before any
                            // deserialisation attempt, and goes to the catch block.
                            xml.LoadXml(XmlNFCe);



                            /*
                            <procEventoNFe versao="1.00" xmlns="http://www.portalfiscal.inf.br/nfe">
                              <evento versao="1.00">
                                <infEvento ...
                              </evento>
                              <retEvento versao="1.00">
                                <infEvento ...
                                </infEvento>
                              </retEvento>
                            </procEventoNFe>
                            */

                            LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe objreceb;
                            try
                            {
                                // When direct deserialisation fails, a minimal procEventoNFe is
                                // rebuilt from the first retEvento element with an empty evento.
                                // The CNPJ read below then fails inside its empty catch, and the
                                // branch stays as received.
                                objreceb = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe>(XmlNFCe);
                            }
                            catch (Exception)
                            {
                                XmlNFCe = XmlNFCe.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                                XmlNFCe = XmlNFCe.Replace("<?xml version=\"1.0\"?>", "");
                                XmlDocument XmlEnviNFe = new XmlDocument();
                                xml.LoadXml(XmlNFCe);

                                XmlEnviNFe.LoadXml("<procEventoNFe><evento/><retEnvEvento><retEvento>" + xml.GetElementsByTagName("retEvento").Item(0).InnerXml + "</retEvento></retEnvEvento></procEventoNFe>");
                                XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                                XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                objreceb = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.procEventoNFe>(XmlEnviNFe.InnerXml);
                            }

                            bDF = true;

                            
                            try
                            {
                                // The branch is taken from the empresa row whose emp_cgc equals
                                // the event CNPJ. A CNPJ without a numeric emp_codigo ends
                                // processing, while an exception while reading the CNPJ keeps the
                                // received branch.
                                string CNPJ = objreceb.evento.infEvento.CNPJ;
                                if (!string.IsNullOrEmpty(CNPJ))
                                {
                                    var cCodLjReceb = EvneNex.DB.DBHelper.LerNome("empresa", "emp_cgc = '" + EscaparSql(CNPJ) + "'", "emp_codigo");
                                    if (!string.IsNullOrEmpty(cCodLjReceb) && EvneNex.Util.IsNumeric(cCodLjReceb))
                                        Filial = Convert.ToInt32(cCodLjReceb);
                                    else
                                    {
                                        /// Fim lógica cancelamento
                                        break;
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }


                            string anoMesMov = data_mov;
                            // Convert.ToDateTime throws on an empty or invalid data_mov, so a
                            // cancellation needs a parseable data_mov to get past this step.
                            anoMesMov = string.Format("{0:yyMM}", Convert.ToDateTime(anoMesMov));
                            // The table name joins 'log', the branch in three digits, 'cfe' and
                            // key characters 2-5; branch 7 with a key starting 352403 gives
                            // log007cfe2403.
                            nomeLogCfe = "log" + Filial.ToString("000") + "cfe" + objreceb.retEnvEvento.retEvento[0].infEvento.chNFe.Substring(2, 4);

                            if (EvneNex.Util.IsDate(data_mov))
                            {
                                // A cancellation whose key month differs from data_mov's yyMM is
                                // dropped.
                                if (objreceb.retEnvEvento.retEvento[0].infEvento.chNFe.Substring(2, 4) != Convert.ToDateTime(data_mov).ToString("yyMM"))
                                {
                                    /// Fim lógica cancelamento
                                    break;
                                }
                            }

                            // Null parameters mean no header is inserted: only an existing row for
                            // the key is marked '02' and loses its trib and pis rows.
                            ProcessarCancelamento(Filial, objreceb.retEnvEvento.retEvento[0].infEvento.chNFe, null);


                            /// Fim lógica cancelamento
                        }

                        if (tp == TipoXML.protNFe)
                        {
                            /// Inicio lógica Autorização
                            XmlDocument XmlNF = new XmlDocument();
                            // The declaration is removed before loading, and the loaded document
                            // is reused by the namespace fallback below.
                            XmlNFCe = EvneNex.Util.RemoveXMLDeclaration(XmlNFCe);
                            XmlNF.LoadXml(XmlNFCe);

                            LinearEstruturaXML.NFE.BaseNF.nfeProc objnfeProc;

                            // For cod_sit '00', the text is tried as is, then with version 4.00
                            // and the namespace set on its root, then wrapped in an nfeProc
                            // element. Any other cod_sit goes straight to the wrapped form.
                            if (cod_sit == "00")
                            {
                                try
                                {
                                    objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlNFCe);
                                }
                                catch
                                {
                                    try
                                    {
                                        XmlNF.DocumentElement.SetAttribute("versao", "4.00");
                                        XmlNF.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                        objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlNF.InnerXml);
                                    }
                                    catch
                                    {

                                        XmlDocument XmlEnviNFe = new XmlDocument();
                                        XmlEnviNFe.LoadXml("<nfeProc>" + XmlNFCe + "</nfeProc>");
                                        XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                                        XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                        objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlEnviNFe.InnerXml);
                                    }

                                }

                            }
                            else
                            {
                                XmlDocument XmlEnviNFe = new XmlDocument();
                                XmlEnviNFe.LoadXml("<nfeProc>" + XmlNFCe + "</nfeProc>");
                                XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                                XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlEnviNFe.InnerXml);
                            }

                            try
                            {
                                // Unlike the cancellation and contingency branches, a CNPJ with no
                                // matching branch only logs a message and keeps the received
                                // Filial.
                                string CNPJ = objnfeProc.NFe.infNFe.emit.CNPJ;
                                if (!string.IsNullOrEmpty(CNPJ))
                                {
                                    var cCodLj = EvneNex.DB.DBHelper.LerNome("empresa", "emp_cgc = '" + EscaparSql(CNPJ) + "'", "emp_codigo");
                                    if (!string.IsNullOrEmpty(cCodLj) && EvneNex.Util.IsNumeric(cCodLj))
                                        Filial = Convert.ToInt32(cCodLj);
                                    else
                                    {
                                        TaltaBex.Model.clsGeralProcXml.CriarLog("Não foi localizado Loja para o CNPJ " + CNPJ + ", o XML será processado com a filial recebida anteriormente.", "Processar_NFCe", "ProcessarXMLLogs");
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }

                            verProc = objnfeProc.NFe.infNFe.ide.verProc.ToString();
                            bDF = true;

                            // Id is 'NFe' followed by the 44-digit key, so Substring(5, 4) gives
                            // key characters 2-5 and Substring(3, 44) the key itself. Id
                            // 'NFe352403…' with branch 12 gives table log012cfe2403.
                            nomeLogCfe = "log" + Filial.ToString("000") + "cfe" + objnfeProc.NFe.infNFe.Id.Substring(5, 4);
                            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, Filial, nomeLogCfe);

                            // Reads the cod_sit already stored for this key, empty when there is
                            // none. It is used to stop a cancellation from being overwritten and a
                            // '00' from being replaced by '09'.
                            string codsitatual = EvneNex.DB.DBHelper.LerNome(nomeLogCfe, "chv_cfe = '" + EscaparSql(objnfeProc.NFe.infNFe.Id.Substring(3, 44)) + "' limit 1", "cod_sit");

                            // A key already marked '02', the value ProcessarCancelamento writes,
                            // is left as it is.
                            if(codsitatual == "02")
                            {
                                break;
                            }


                            // The emission month of dhEmi must equal the key's yyMM, otherwise
                            // nothing is written: a dhEmi in March 2024 needs '2403'.
                            if (objnfeProc.NFe.infNFe.Id.Substring(5, 4) != string.Format("{0:yyMM}", Convert.ToDateTime(objnfeProc.NFe.infNFe.ide.dhEmi)))
                            {
                                /// Fim lógica Autorização
                                break;
                            }

                            logcfe = new TaltaBex.Model.LogCFe();
                            logcfe.NomeTabela = nomeLogCfe;
                            logcfe.chv_cfe = objnfeProc.NFe.infNFe.Id.Substring(3);
                            // Caixa and RV are stored zero-padded: Caixa 5 becomes '005' and RV 42
                            // becomes '000042', the forms the later deletes and inserts match on.
                            logcfe.caixa = Caixa.ToString("000");
                            logcfe.num_cfe = Convert.ToInt64(objnfeProc.NFe.infNFe.ide.nNF);
                            logcfe.dt_doc = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(objnfeProc.NFe.infNFe.ide.dhEmi));
                            // For an authorisation, dt_mov copies the emission date; data_mov from
                            // the parameters is not used here.
                            logcfe.dt_mov = logcfe.dt_doc;

                            // A non-numeric serie parses to 0 and is stored as '0'.
                            int.TryParse(objnfeProc.NFe.infNFe.ide.serie.ToString(), out int iserie);
                            logcfe.serie = iserie.ToString();

                            logcfe.cod_mod = objnfeProc.NFe.infNFe.ide.mod;
                            // An incoming '09' does not replace a stored '00'; any other cod_sit
                            // is written as received.
                            if(cod_sit == "09" && codsitatual == "00")
                            {
                                cod_sit = "00";
                            }
                            logcfe.cod_sit = cod_sit;
                            logcfe.vl_cfe = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vNF;
                            logcfe.vl_pis = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vPIS;
                            logcfe.vl_cofins = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vCOFINS;
                            logcfe.vl_desc = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vDesc;
                            logcfe.vl_merc = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vProd;
                            logcfe.vl_out_da = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vOutro;
                            logcfe.vl_icms = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vICMS;
                            logcfe.vl_frete = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vFrete;
                            logcfe.vl_pis_st = 0;
                            logcfe.vl_cofins_st = 0;
                            // Only the first payment line's indPag is recorded; with no payment
                            // lines, indpag is not assigned.
                            if (objnfeProc.NFe.infNFe.pag.detPag.Count > 0)
                            {
                                logcfe.indpag = Convert.ToInt32(objnfeProc.NFe.infNFe.pag.detPag[0].indPag);
                            }
                            logcfe.bc_icms = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vBC;
                            logcfe.rv = RV.ToString("000000");
                            logcfe.nfe_devol = EvneNex.Util.RetNFeDevol(Filial, logcfe.cod_sit, logcfe.chv_cfe, logcfe.dt_doc, logcfe.rv, logcfe.caixa);
                            // ICMSTot.vFCP must be present, because reading .Value of an empty
                            // nullable throws, and the attempt then ends in the catch block before
                            // Gravar runs.
                            logcfe.vl_fcp = (double)objnfeProc.NFe.infNFe.total.ICMSTot.vFCP.Value;
                            // The header goes in first, so the update and copies below can find
                            // it; it is written on the shared connection.
                            logcfe.Gravar(true, true, conn);
                            // The staging table is created on the same connection as the later
                            // copies, because a temporary table is visible only to the connection
                            // that created it. Drop clears any table of that name first.
                            using (EvneNex.Model.TabelaTemporaria temp = new EvneNex.Model.TabelaTemporaria("cfetemp", conn))
                            {
                                temp.Drop();

                                csql = "create temporary table if not exists " + temp + " (rv int(8) not null default 0, num_cfe int(9) not null default 0, dt_doc date default null, caixa int(3) not null default 0, cst_icms varchar(3), cfop varchar(4), aliq_icms decimal (16,3), ";
                                csql += "vl_opr decimal (16,3), vl_desc decimal (16,3), vl_bc_icms decimal (16,3), vl_icms decimal (16,3), cst_pis varchar(3), ";
                                csql += "es1_piscofins smallint(3), aliq_pis decimal(16,5), vl_pis decimal(16,2), aliq_cofins decimal(16,5), vl_cofins decimal(16,2), natrec varchar(3), ";
                                csql += "vl_fcp decimal(16,3) not null default 0, aliq_fcp decimal(16,3) not null default 0,";
                                csql += "codprod int(10), um varchar(3), item smallint(3), quant decimal(16,3), es1_tributacao varchar(3), vl_frete decimal(16,3) not null default 0 ) engine=" + EvneNex.Repositorio.Ini.Engine;
                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);

                                // Per-document accumulators. val_pis_me and val_cofins_me sum the
                                // item PIS and COFINS amounts, and after the loop they replace the
                                // header's vl_pis and vl_cofins.
                                double pPIS = 0;
                                double pCOFINS = 0;
                                double vPIS = 0;
                                double vCOFINS = 0;
                                string stCST = "";
                                string natrec = "";
                                double prod_vl_total = 0;
                                int antaliq = 0;
                                double sentotal_vPIS = 0;
                                double sentotal_vCOFINS = 0;
                                double dValNFe_it = 0;
                                double val_pis_me = 0;
                                double val_cofins_me = 0;
                                foreach (var item in objnfeProc.NFe.infNFe.det)
                                {
                                    Model.clsDadosProd dadosprod = new TaltaBex.Model.clsDadosProd();
                                    string es1_tributacao = "";
                                    string cCodLJ = "";
                                    double cCodPro;
                                    cCodPro = Convert.ToInt64(item.prod.cProd);

                                    // Code resolution runs only when ValidarVersaoXML returns 0
                                    // for the document's verProc; otherwise cProd is the product
                                    // code as it stands.
                                    if (TaltaBex.Model.clsGeralProcXml.ValidarVersaoXML(verProc) == 0)
                                    {
                                        // Without a GTIN, documents on or before
                                        // data_limite_proc_ant treat cProd as a barcode and read
                                        // its es1_cod, while later documents look cProd up as
                                        // es1_cod. Both then fall back to cProd padded to 13 and
                                        // then 14 digits as a barcode; 789 becomes '0000000000789'
                                        // and then '00000000000789'.
                                        if (string.IsNullOrEmpty(item.prod.cEAN.Trim()) || item.prod.cEAN.Equals("SEM GTIN"))
                                        {
                                            if (DateTime.Parse(objnfeProc.NFe.infNFe.ide.dhEmi).Date <= DateTime.Parse(EvneNex.DB.DBHelper.LerNome("cydero_configuracoes", "1=1", "data_limite_proc_ant", "C")))
                                            {
                                                cCodLJ = EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(item.prod.cProd) + "'", "es1_cod", "C", "", "", conn);
                                            }
                                            else
                                            {
                                                cCodLJ = EvneNex.DB.DBHelper.LerNome("es1a", "es1_cod = '" + EscaparSql(item.prod.cProd) + "'", "es1_codbarra", "C", "", "", conn);
                                            }

                                            if (string.IsNullOrEmpty(cCodLJ))
                                            {
                                                cCodLJ = EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + cCodPro.ToString("0000000000000") + "'", "es1_cod", "C", "", "", conn);
                                            }

                                            if (string.IsNullOrEmpty(cCodLJ))
                                            {
                                                cCodLJ = EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + cCodPro.ToString("00000000000000") + "'", "es1_cod", "C", "", "", conn);
                                            }

                                            // A product still unresolved is logged, and the item
                                            // keeps cProd as its code.
                                            if (string.IsNullOrEmpty(cCodLJ))
                                            {
                                                EvneNex.Util.CriarLog("ProcessarXML RV:" + RV.ToString() + " - CHAVE: " + logcfe.chv_cfe + " - CAIXA: " + Caixa.ToString("000") +
                                                    " - Erro: Produto não encontrado na es1a: cProd= " + cCodPro.ToString(),
                                                    "Processar_NFCe", "ProcessarXMLLogs");
                                            }

                                            // Only documents up to the cut-off date swap cProd for
                                            // the resolved es1_cod; later documents keep cProd
                                            // even when a match was found.
                                            if (DateTime.Parse(objnfeProc.NFe.infNFe.ide.dhEmi).Date <= DateTime.Parse(EvneNex.DB.DBHelper.LerNome("cydero_configuracoes", "1=1", "data_limite_proc_ant", "C")))
                                            {
                                                if (!string.IsNullOrEmpty(cCodLJ))
                                                    cCodPro = Convert.ToInt64(cCodLJ);
                                            }
                                        }
                                        else
                                        {
                                            // With a GTIN, the code is sought first by exact
                                            // barcode and then by the rightmost 13 characters, so
                                            // a 14-digit '07891234567895' becomes '7891234567895'.
                                            // Next comes the numeric value of abs(es1_codbarra),
                                            // and finally cProd is used. A failed parse leaves 0,
                                            // which moves the search on to the next step.
                                            bool lRetFunc;
                                            lRetFunc = double.TryParse(EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(item.prod.cEAN) + "'", "es1_cod", "C", "", "", conn), out cCodPro);
                                            if (!lRetFunc || cCodPro == 0)
                                                lRetFunc = double.TryParse(EvneNex.DB.DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(EvneNex.Util.Right(item.prod.cEAN, 13)) + "'", "es1_cod", "C", "", "", conn), out cCodPro);
                                            if (!lRetFunc || cCodPro == 0)
                                                double.TryParse(EvneNex.DB.DBHelper.LerNome("es1a", "abs(es1_codbarra) = '" + Convert.ToInt64(item.prod.cEAN) + "'", "es1_cod", "C", "", "", conn), out cCodPro);
                                            if (cCodPro == 0)
                                                cCodPro = Convert.ToInt64(item.prod.cProd);


                                        }
                                    }

                                    // Reads the product's rate code, CST and natreceita from es1
                                    // and, through the left join, from an es1k period whose
                                    // inicio-termino range contains the emission date. When such a
                                    // period exists, its values take precedence over es1's.
                                    csql = "select es1.es1_pisconfins as es1aliq, es1.es1_cstpis as es1cst, es1.pis_natreceita as es1nat, ";
                                    csql += "es1k.es1_piscofins as antaliq, es1k.es1_cstpis as antcst, es1k.pis_natreceita as antnat ";
                                    csql += "from es1 left join es1k on es1.es1_cod = es1k.es1_cod and es1.es1_empresa = es1k.es1_empresa ";
                                    csql += "and '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(objnfeProc.NFe.infNFe.ide.dhEmi)) + "' between es1k.inicio and es1k.termino ";
                                    csql += "where es1.es1_cod = " + cCodPro + " and es1.es1_empresa = " + Filial;
                                    DataTable dtespoi = EvneNex.Model.BaseModel.ExecutaQueryDT(csql, conn);
                                    // A product with no es1 row for this branch gets no staging
                                    // row, so it adds nothing to trib, pis or the PIS and COFINS
                                    // totals.
                                    if (dtespoi.Rows.Count > 0)
                                    {
                                        DataRow dr = dtespoi.Rows[0];
                                        dadosprod.vFrete = Convert.ToDouble(item.prod.vFrete);
                                        // Operation value per item is vProd − vDesc + vOutro +
                                        // vFrete; for example, 100.00 − 10.00 + 2.00 + 5.00 =
                                        // 97.00. This value is both the PIS/COFINS base and
                                        // vl_opr.
                                        prod_vl_total = Convert.ToDouble(item.prod.vProd) - Convert.ToDouble(item.prod.vDesc) + Convert.ToDouble(item.prod.vOutro) 
                                            + dadosprod.vFrete;
                                        sentotal_vCOFINS += Convert.ToDouble(item.prod.vProd);
                                        sentotal_vPIS += prod_vl_total;
                                        if (!(dr["antaliq"] is DBNull))
                                        {
                                            antaliq = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["antaliq"], "N");
                                            // The rate code selects a st_piscofins row; tab_valor
                                            // feeds pPIS and tab_cofins feeds pCOFINS, both
                                            // divided by 100 when the amounts are computed below.
                                            pPIS = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("st_piscofins", "tab_cod = " + antaliq, "tab_valor", "N", "", "", conn));
                                            pCOFINS = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("st_piscofins", "tab_cod = " + antaliq, "tab_cofins", "N", "", "", conn));
                                            stCST = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["antcst"].ToString(), "N");
                                            natrec = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["antnat"].ToString(), "N");
                                        }
                                        else
                                        {
                                            antaliq = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["es1aliq"], "N");
                                            pPIS = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("st_piscofins", "tab_cod = " + dr["es1aliq"].ToString(), "tab_valor", "N", "", "", conn));
                                            pCOFINS = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome("st_piscofins", "tab_cod = " + dr["es1aliq"].ToString(), "tab_cofins", "N", "", "", conn));
                                            stCST = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["es1cst"].ToString(), "N");
                                            natrec = TaltaBex.Model.clsGeralProcXml.VerficaNulo(dr["es1nat"].ToString(), "N");
                                        }
                                        dValNFe_it = prod_vl_total;
                                        vPIS = 0;
                                        vCOFINS = 0;
                                        // Amounts are computed only for CST '001' or '002'; every
                                        // other CST leaves both at 0. With a 97.00 base and a 1.65
                                        // rate, Moeda receives 1.6005 and 2 decimals.
                                        if (stCST.Equals("001") || stCST.Equals("002"))
                                        {
                                            vPIS = TaltaBex.Model.clsGeralProcXml.Moeda((dValNFe_it * pPIS) / 100, 2);
                                            vCOFINS = TaltaBex.Model.clsGeralProcXml.Moeda((dValNFe_it * pCOFINS) / 100, 2);
                                        }

                                        val_pis_me += vPIS;
                                        val_cofins_me += vCOFINS;

                                        // es1_tributacao first holds the product's tax code from
                                        // es1, then is replaced by the codpdv the icms table maps
                                        // that code to.
                                        es1_tributacao = EvneNex.DB.DBHelper.LerNome("es1", "es1_cod = " + cCodPro + " and es1_empresa = " + Filial, "es1_tributacao", "C", "", "", conn);
                                        es1_tributacao = EvneNex.DB.DBHelper.LerNome("icms", "codigo = " + es1_tributacao, "codpdv", "C", "", "", conn);
                                        // Fills CST, base, rate, ICMS and FCP values from
                                        // whichever ICMS group the item carries; RetDadosProd sets
                                        // the order in which groups overwrite each other.
                                        RetDadosProd(item.imposto.ICMS, ref dadosprod, item.prod.CFOP);

                                        // The values follow the staging table's column order.
                                        // Decimal fields are formatted in pt-BR with three
                                        // decimals and passed through gVgPt, while pPIS and
                                        // pCOFINS are written with the invariant culture.
                                        csql = "insert into " + temp + " values (" +
                                            "" + Convert.ToInt32(logcfe.rv) + "," + logcfe.num_cfe.ToString() + ",'" + logcfe.dt_doc + "'," + logcfe.caixa + ",'" + EscaparSql(dadosprod.sCST) + "', '" + EscaparSql(item.prod.CFOP) + "', " + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.pICMS.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " +
                                            "" + TaltaBex.Model.clsGeralProcXml.gVgPt(prod_vl_total.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(item.prod.vDesc.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.bc_icms.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.vICMS.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " +
                                            "'" + stCST + "', " + antaliq.ToString() + ", " + pPIS.ToString(CultureInfo.InvariantCulture) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(vPIS.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + pCOFINS.ToString(CultureInfo.InvariantCulture) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(vCOFINS.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", '" + natrec + "', " +
                                            "" + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.vFCP.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.pFCP.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", " + cCodPro.ToString() + ", '" + EscaparSql(item.prod.uCom) + "', " + Convert.ToInt32(item.nItem) + ", " + TaltaBex.Model.clsGeralProcXml.gVgPt(item.prod.qCom.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ", '"+ es1_tributacao + "'," + TaltaBex.Model.clsGeralProcXml.gVgPt(dadosprod.vFrete.ToString("N3", CultureInfo.GetCultureInfo("pt-BR")), false) + ")";
                                        EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                                    }
                                }
                                // After the item loop, the header's vl_pis and vl_cofins are
                                // replaced by the item sums rounded through Moeda, and cod_sit is
                                // written again. The IBS/CBS totals and vl_tot_cfe are filled too,
                                // falling back to 0 when the document lacks those groups.
                                csql = "update " + nomeLogCfe + " set vl_pis = " + TaltaBex.Model.clsGeralProcXml.gVgPt(TaltaBex.Model.clsGeralProcXml.Moeda(val_pis_me, 2).ToString(), false) + ", vl_cofins = " + TaltaBex.Model.clsGeralProcXml.gVgPt(TaltaBex.Model.clsGeralProcXml.Moeda(val_cofins_me, 2).ToString(), false) + ", cod_sit = '" + logcfe.cod_sit + "'," +
                                    " bc_IBSCBS = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.IBSCBSTot?.vBCIBSCBS).GetValueOrDefault().ToString(), false) + 
                                    ", vl_IBSUF  = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.IBSCBSTot?.vIBSUF).GetValueOrDefault().ToString(), false) +
                                    ", vl_IBSMun = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.IBSCBSTot?.vIBSMun).GetValueOrDefault().ToString(), false) +
                                    ", vl_IBS    = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.IBSCBSTot?.vTotIBS).GetValueOrDefault().ToString(), false) +
                                    ", vl_CBS    = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.IBSCBSTot?.vCBS).GetValueOrDefault().ToString(), false) +
                                    ", vl_tot_cfe = " + TaltaBex.Model.clsGeralProcXml.gVgPt((objnfeProc?.NFe?.infNFe?.total?.vNFTot).GetValueOrDefault().ToString(), false);

                                // The header row is matched by serie, rv and num_cfe, not by key.
                                csql = csql + " where serie = '" + logcfe.serie + "' and rv = '" + logcfe.rv + "' and num_cfe = " + logcfe.num_cfe.ToString();

                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);


                                // Existing trib, pis and rtc rows for this document, including
                                // rows with an empty rv, are removed before the copies.
                                // Reprocessing the same XML therefore replaces those rows instead
                                // of adding a second set. The rtc table names its number column
                                // num_nfce.
                                csql = "delete from " + nomeLogCfe + "trib where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                                csql = "delete from " + nomeLogCfe + "pis where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                                csql = "delete from " + nomeLogCfe + "rtc where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_nfce = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);

                                // With bDF false, trib gets one row per CST_ICMS, CFOP and
                                // ALIQ_ICMS with summed values. With bDF true, each staged item
                                // becomes its own trib row carrying codprod, um, item and quant.
                                if (!bDF)
                                {
                                    csql = "replace into " + nomeLogCfe + "trib (caixa,num_cfe,dt_doc,serie,cst_icms,cfop,aliq_icms,vl_opr,vl_bc_icms,vl_icms,vl_fcp,aliq_fcp, rv, chv_cfe, vl_frete) ";
                                    csql += " select '" + logcfe.caixa + "' as caixa, " + logcfe.num_cfe.ToString() + " as num_cfe, '" + logcfe.dt_doc + "' as dt_doc, " + logcfe.serie + " as serie, ";
                                    csql += "CST_ICMS, CFOP, ALIQ_ICMS, sum(VL_OPR) as VL_OPR, sum(VL_BC_ICMS) as VL_BC_ICMS, sum(VL_ICMS) as VL_ICMS, sum(VL_FCP) as vl_fcp, aliq_fcp, '" + logcfe.rv + "' as rv, '" + EscaparSql(logcfe.chv_cfe) + "' as chv_cfe, vl_frete ";
                                    csql += "from " + temp + " group by CST_ICMS, CFOP, ALIQ_ICMS";
                                }
                                else
                                {
                                    csql = "replace into " + nomeLogCfe + "trib (caixa,num_cfe,dt_doc,serie,cst_icms,cfop,aliq_icms,vl_opr,vl_bc_icms,vl_icms,vl_fcp,aliq_fcp,codprod,um,item,quant, rv, chv_cfe, vl_frete) ";
                                    csql += " select '" + logcfe.caixa + "' as caixa, " + logcfe.num_cfe.ToString() + " as num_cfe, '" + logcfe.dt_doc + "' as dt_doc, " + logcfe.serie + " as serie, ";
                                    csql += "CST_ICMS, CFOP, ALIQ_ICMS, (VL_OPR) as VL_OPR, (VL_BC_ICMS) as VL_BC_ICMS, (VL_ICMS) as VL_ICMS, (VL_FCP) as vl_fcp, aliq_fcp, codprod, um, item, quant, '" + logcfe.rv + "' as rv, '" + EscaparSql(logcfe.chv_cfe) + "' as chv_cfe, vl_frete ";
                                    csql += "from " + temp + " where rv = " + logcfe.rv + " and num_cfe = " + logcfe.num_cfe.ToString() + " and caixa = " + logcfe.caixa + " and dt_doc = '" + logcfe.dt_doc + "'";
                                }

                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                                // Each staged item becomes one pis row; vl_bc repeats vl_opr, so
                                // the PIS/COFINS base equals the operation value computed above.
                                csql = "replace into " + nomeLogCfe + "pis (caixa, num_cfe, dt_doc, serie, item, es1_cod, es1_piscofins, cst_pis, cfop, vl_opr, vl_desc, vl_bc, aliq_pis, vl_pis, aliq_cofins, vl_cofins, natrec, es1_tributacao, vl_icms, rv, chv_cfe, vl_frete)";
                                csql += " select '" + logcfe.caixa + "' as caixa, " + logcfe.num_cfe.ToString() + " as num_cfe, '" + logcfe.dt_doc + "' as dt_doc, " + logcfe.serie + " as serie, ";
                                csql += "item, codprod, es1_piscofins, cst_pis, cfop, (vl_opr) as vl_opr, (vl_desc) as vl_desc, (vl_opr) as vl_bc, aliq_pis, (vl_pis) as vl_pis, ";
                                csql += "aliq_cofins, (vl_cofins) as vl_cofins, natrec, es1_tributacao, vl_icms, '" + logcfe.rv + "' as rv, '" + EscaparSql(logcfe.chv_cfe) + "' as chv_cfe, vl_frete from " + temp.Nome + " where rv = " + logcfe.rv + " and num_cfe = " + logcfe.num_cfe.ToString() + " and caixa = " + logcfe.caixa + " and dt_doc = '" + logcfe.dt_doc + "'";

                                EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);

                                // rtc rows come straight from the deserialised document, not from
                                // the staging table, so items without an es1 row still get one.
                                GravarLogRtc(nomeLogCfe, logcfe, objnfeProc, conn);
                            }

                            /// Fim lógica Autorização
                        }
                         
                        // Contingency input is a bare NFe element: only the namespace is set on
                        // its root before deserialising, and there are no fallback forms.
                        if (tp == TipoXML.ContNFe)
                        {
                            /// Inicio lógica Contingência

                            XmlDocument XmlNF = new XmlDocument();

                            XmlNF.LoadXml(XmlNFCe);
                            XmlNF.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                            LinearEstruturaXML.NFE.BaseNF.NFe objnfeProc;
                            objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.NFe>(XmlNF.InnerXml);

                            try
                            {
                                string CNPJ = objnfeProc.infNFe.emit.CNPJ;
                                if (!string.IsNullOrEmpty(CNPJ))
                                {
                                    // A CNPJ with no numeric emp_codigo ends processing, as in the
                                    // cancellation branch; an exception keeps the received branch.
                                    var cCodLj = EvneNex.DB.DBHelper.LerNome("empresa", "emp_cgc = '" + EscaparSql(CNPJ) + "'", "emp_codigo");
                                    if (!string.IsNullOrEmpty(cCodLj) && EvneNex.Util.IsNumeric(cCodLj))
                                        Filial = Convert.ToInt32(cCodLj);
                                    else
                                    {
                                        /// Fim lógica Contingência
                                        break;
                                    }
                                }
                            }
                            catch (Exception)
                            {

                            }

                            bDF = true;
                            // The table name is built from the branch and key characters 2-5, as
                            // in the authorisation branch, but here there is no check that the
                            // emission month matches.
                            nomeLogCfe = "log" + Filial.ToString("000") + "cfe" + objnfeProc.infNFe.Id.Substring(5, 4);
                            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, Filial, nomeLogCfe);

                            string codsitatual = EvneNex.DB.DBHelper.LerNome(nomeLogCfe, "chv_cfe = '" + EscaparSql(objnfeProc.infNFe.Id.Substring(3, 44)) + "' limit 1", "cod_sit");

                            if (codsitatual == "02")
                            {
                                break;
                            }

                            logcfe = new TaltaBex.Model.LogCFe();
                            logcfe.NomeTabela = nomeLogCfe;
                            logcfe.chv_cfe = objnfeProc.infNFe.Id.Substring(3);
                            logcfe.caixa = Caixa.ToString("000");
                            logcfe.num_cfe = Convert.ToInt64(objnfeProc.infNFe.ide.nNF);
                            // Contingency takes the date from ide.dhEmi like the other branches,
                            // and from the older dEmi only when dhEmi is absent.
                            logcfe.dt_doc = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(objnfeProc.infNFe.ide.dhEmi ?? objnfeProc.infNFe.ide.dEmi));
                            // dt_mov is set from data_mov only when one is given; otherwise it is
                            // not assigned.
                            if (data_mov.Trim() != "")
                            {
                                logcfe.dt_mov = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(data_mov));
                            }

                            int.TryParse(objnfeProc.infNFe.ide.serie.ToString(), out int iserie);
                            logcfe.serie = iserie.ToString();

                            logcfe.cod_mod = objnfeProc.infNFe.ide.mod;

                            if (cod_sit == "09" && codsitatual == "00")
                            {
                                cod_sit = "00";
                            }
                            logcfe.cod_sit = cod_sit;
                            logcfe.vl_cfe = (double)objnfeProc.infNFe.total.ICMSTot.vNF;
                            logcfe.vl_pis = (double)objnfeProc.infNFe.total.ICMSTot.vPIS;
                            logcfe.vl_cofins = (double)objnfeProc.infNFe.total.ICMSTot.vCOFINS;
                            logcfe.vl_desc = (double)objnfeProc.infNFe.total.ICMSTot.vDesc;
                            logcfe.vl_merc = (double)objnfeProc.infNFe.total.ICMSTot.vProd;
                            logcfe.vl_out_da = (double)objnfeProc.infNFe.total.ICMSTot.vOutro;
                            logcfe.vl_icms = (double)objnfeProc.infNFe.total.ICMSTot.vICMS;
                            logcfe.vl_frete = (double)objnfeProc.infNFe.total.ICMSTot.vFrete;
                            logcfe.vl_pis_st = 0;
                            logcfe.vl_cofins_st = 0;
                            if (objnfeProc.infNFe.pag.detPag.Count > 0)
                            {
                                logcfe.indpag = Convert.ToInt32(objnfeProc.infNFe.pag.detPag[0].indPag);

                            }
                            logcfe.bc_icms = (double)objnfeProc.infNFe.total.ICMSTot.vBC;
                            logcfe.rv = RV.ToString("000000");
                            logcfe.nfe_devol = EvneNex.Util.RetNFeDevol(Filial, logcfe.cod_sit, logcfe.chv_cfe, logcfe.dt_doc, logcfe.rv, logcfe.caixa);
                            logcfe.vl_fcp = (double)objnfeProc.infNFe.total.ICMSTot.vFCP;

                            // Only the header is written, with no trib, pis or rtc rows, and
                            // Gravar is called without the shared connection.
                            logcfe.Gravar(false, true);
                            
                            /// Fim lógica Contingência
                        }

                        if (tp == TipoXML.DenegNFe)
                        {
                            /// Inicio lógica Denegar
                            XmlDocument XmlNF = new XmlDocument();
                            // Denial keeps the received Filial, since no CNPJ lookup happens here,
                            // and uses the same three parse attempts as an authorisation with
                            // cod_sit '00'.
                            XmlNFCe = EvneNex.Util.RemoveXMLDeclaration(XmlNFCe);
                            XmlNF.LoadXml(XmlNFCe);

                            LinearEstruturaXML.NFE.BaseNF.nfeProc objnfeProc;
                            try
                            {
                                objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlNFCe);
                            }
                            catch
                            {
                                try
                                {
                                    XmlNF.DocumentElement.SetAttribute("versao", "4.00");
                                    XmlNF.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                    objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlNF.InnerXml);
                                }
                                catch
                                {
                                    XmlDocument XmlEnviNFe = new XmlDocument();
                                    XmlEnviNFe.LoadXml("<nfeProc>" + XmlNFCe + "</nfeProc>");
                                    XmlEnviNFe.DocumentElement.SetAttribute("versao", "4.00");
                                    XmlEnviNFe.DocumentElement.SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe");
                                    objnfeProc = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.NFE.BaseNF.nfeProc>(XmlEnviNFe.InnerXml);
                                }
                            }
                            nomeLogCfe = "log" + Filial.ToString("000") + "cfe" + objnfeProc.NFe.infNFe.Id.Substring(5, 4);

                            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, Filial, nomeLogCfe);

                            if (objnfeProc.NFe.infNFe.Id.Substring(5, 4) != string.Format("{0:yyMM}", Convert.ToDateTime(objnfeProc.NFe.infNFe.ide.dhEmi)))
                            {
                                /// Fim lógica Denegar
                                break;
                            }
                            // A key not yet in the table gets a fresh header with cod_sit '04' and
                            // no amounts. Any row at the same caixa, num_cfe, dt_doc and serie is
                            // deleted first. After a 300 ms pause the header is written, and then
                            // the child rows for that position are deleted.
                            if (EvneNex.DB.DBHelper.LerNome(nomeLogCfe, "chv_cfe = '" + EscaparSql(objnfeProc.NFe.infNFe.Id.Substring(3)) + "'", "num_cfe") == "")
                            {
                                logcfe = new TaltaBex.Model.LogCFe();
                                logcfe.NomeTabela = nomeLogCfe;
                                logcfe.chv_cfe = objnfeProc.NFe.infNFe.Id.Substring(3);
                                logcfe.caixa = Caixa.ToString("000");
                                logcfe.num_cfe = Convert.ToInt64(objnfeProc.NFe.infNFe.ide.nNF);
                                logcfe.dt_doc = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(objnfeProc.NFe.infNFe.ide.dhEmi));
                                logcfe.dt_mov = logcfe.dt_doc;

                                int.TryParse(objnfeProc.NFe.infNFe.ide.serie.ToString(), out int iserie);
                                logcfe.serie = iserie.ToString();

                                logcfe.cod_mod = objnfeProc.NFe.infNFe.ide.mod;
                                logcfe.cod_sit = "04";
                                if (objnfeProc.NFe.infNFe.pag.detPag.Count > 0)
                                {
                                    logcfe.indpag = Convert.ToInt32(objnfeProc.NFe.infNFe.pag.detPag[0].indPag);
                                }
                                logcfe.rv = RV.ToString("000000");
                                logcfe.nfe_devol = EvneNex.Util.RetNFeDevol(Filial, logcfe.cod_sit, logcfe.chv_cfe, logcfe.dt_doc, logcfe.rv, logcfe.caixa);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + " where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = " + logcfe.serie, conn, false);
                                Thread.Sleep(300);
                                logcfe.Gravar(false, true);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "trib where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "'", conn, false);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "pis where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "'", conn, false);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "rtc where caixa = '" + Caixa.ToString("000") + "' and num_nfce = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "'", conn, false);
                            }
                            else
                            {
                                // A key already present keeps its row: its trib, pis and rtc rows
                                // are deleted, and its amounts are zeroed with cod_sit '04'. Rows
                                // are matched by the stored num_cfe, dt_doc and serie plus the
                                // received Caixa.
                                List<TaltaBex.Model.LogCFe> lstlog = TaltaBex.Model.LogCFe.LocalizarPorQuery("select * from " + nomeLogCfe + " where chv_cfe ='" + EscaparSql(objnfeProc.NFe.infNFe.Id.Substring(3)) + "'");
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "trib where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'", conn, false);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "pis where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'", conn, false);
                                EvneNex.Model.BaseModel.ExecutaQuery("delete from " + nomeLogCfe + "rtc where caixa = '" + Caixa.ToString("000") + "' and num_nfce = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'", conn, false);
                                EvneNex.Model.BaseModel.ExecutaQuery("update " + nomeLogCfe + " set cod_sit = '04', vl_cfe = 0, vl_pis = 0, vl_cofins = 0, cnpj_cpf = '', vl_desc = 0, vl_merc = 0, vl_out_da = 0,  vl_icms = 0, vl_pis_st = 0, vl_cofins_st = 0, bc_icms = 0, vl_fcp = 0, vl_frete = 0 where caixa = '" + Caixa.ToString("000") + "' and num_cfe = " + lstlog[0].num_cfe.ToString() + " and dt_doc = '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(lstlog[0].dt_doc)) + "' and serie = '" + lstlog[0].serie + "'", conn, false);
                            }
                            
                            /// Fim lógica Denegar

                        }

                        EvneNex.Util.CriarLog(string.Format("#[RV {0}]# Processamento LogCfe Finalizado", RV), "", "");

                        // A zero here means the header row for this key has no matching pis and
                        // trib rows (the inner joins need all three). The row is then counted as
                        // an incomplete write and the document is retried. Only an authorisation
                        // writes those rows; the other kinds are not checked.
                        if (tp == TipoXML.protNFe && Convert.ToInt32(EvneNex.DB.DBHelper.LerNome("(SELECT COALESCE(cfe.num_cfe, 0) AS num_cfe FROM " + nomeLogCfe + " cfe inner JOIN " + nomeLogCfe + "pis pis ON cfe.num_cfe = pis.num_cfe inner JOIN " + nomeLogCfe + "trib trib ON cfe.num_cfe = trib.num_cfe where cfe.chv_cfe = '" + EscaparSql(logcfe.chv_cfe) + "' LIMIT 1) AS num_cfe", "1=1", "num_cfe", "N", "", "", conn)) == 0)
                        {
                            // Attempts 1 to 3 go round again. On the fourth failed check, the
                            // document's child rows, header and arqs row are removed and an
                            // exception is thrown, so the catch block saves the XML.
                            if (nTentativas < 4)
                            {
                                continue;
                            }

                            csql = "delete from " + nomeLogCfe + "trib where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                            EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                            csql = "delete from " + nomeLogCfe + "pis where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                            EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                            csql = "delete from " + nomeLogCfe + "rtc where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_nfce = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                            EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                            csql = "delete from " + nomeLogCfe + " where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                            EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                            // The arqs table name takes the month (characters 5-6 of the
                            // yyyy-MM-dd dt_mov) before the two-digit year (characters 2-3). That
                            // gives cydero + MM + yy + _arqs, the reverse of the yyMM suffix used
                            // by the log tables.
                            csql = "delete from cydero" + logcfe.dt_mov.Substring(5, 2) + logcfe.dt_mov.Substring(2, 2) + "_arqs where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_nfce = " + logcfe.num_cfe.ToString() + " and data = '" + logcfe.dt_doc + "' and serie = '" + logcfe.serie + "' and rv in ('', '" + logcfe.rv.PadLeft(6, '0') + "')";
                            EvneNex.Model.BaseModel.ExecutaQuery(csql, conn, false);
                            EvneNex.Util.CriarLog("ProcessarXML RV:" + RV.ToString() + " - CHAVE: " + logcfe.chv_cfe + " - CAIXA: " + Caixa.ToString("000") +
                                " - Erro: Não conseguido inserir os dados na LogCFe",
                                                    "Processar_NFCe", "ProcessarXMLLogs");
                            throw new Exception("Erro forçado - Não conseguido inserir os dados na LogCFe.");
                        }

                    }

                }
                catch (Exception ex)
                {
                    // Saves under NFCe\PendenteProcessamento\LJ plus the three-digit branch inside
                    // the base directory. Filial here is the value in force when the error
                    // happened, possibly already replaced from the CNPJ.
                    TaltaBex.Model.clsGeralProcXml.CriarLog("ProcessarXML RV " + RV.ToString() + " Erro: " + ex.Message + "\n\r" + ex.StackTrace, "Processar_NFCe", "ProcessarXMLLogs");

                    string cDirPendProc = EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + "NFCe\\PendenteProcessamento";
                    cDirPendProc = string.Format(cDirPendProc + "\\LJ{0}", string.Format("{0:000}", Filial));
                    if (!Directory.Exists(cDirPendProc))
                    {
                        Directory.CreateDirectory(cDirPendProc);
                    }
                    // Nothing is saved when the failure came before the header object was built,
                    // so cancellations, voided ranges and early parse errors are only logged. File
                    // names are NFe + key + a suffix + the three-digit Caixa, e.g.
                    // -procNFe.xml.005 for an authorisation with cod_sit '00'. Contingency and
                    // other authorisations use -ContOff, and denials use -DenegNFe.
                    if (logcfe != null)
                    {
                        if (!string.IsNullOrEmpty(logcfe.chv_cfe))
                        {
                            if (tp == TipoXML.protNFe && logcfe.cod_sit == "00")
                            {
                                EvneNex.Util.SalvarXML(XmlNFCe, cDirPendProc + "\\NFe" + logcfe.chv_cfe + "-procNFe.xml." + Caixa.ToString("000"));
                            }
                            else if (tp == TipoXML.ContNFe || (tp == TipoXML.protNFe && logcfe.cod_sit != "00"))
                            {
                                EvneNex.Util.SalvarXML(XmlNFCe, cDirPendProc + "\\NFe" + logcfe.chv_cfe + "-ContOff.xml." + Caixa.ToString("000"));
                            }
                            else if (tp == TipoXML.DenegNFe)
                            {
                                EvneNex.Util.SalvarXML(XmlNFCe, cDirPendProc + "\\NFe" + logcfe.chv_cfe + "-DenegNFe.xml." + Caixa.ToString("000"));
                            }
                        }
                        // VerificaErroCorrompimento receives the message, HResult and table name
                        // of every failure that had a header object, whether or not a file was
                        // saved.
                        EvneNex.Util.VerificaErroCorrompimento(ex.Message,
                            ex.HResult, "", logcfe.NomeTabela);
                    }
                }
                // Reached after the try finishes or an error is logged; the loop runs again only
                // through the continue above.
                break;
            }
        }
        

        /// <summary>
        /// Writes one rtc row per item in a single multi-row replace statement, keyed by the
        /// header's caixa, num_cfe (as num_nfce), rv, dt_doc and serie. IBS/CBS fields come from
        /// the item's nested IBSCBS groups and stay 0 when a group is absent. A document with no
        /// items sends no statement, and errors are rethrown to ProcessarXMLLogs.
        /// </summary>
        private void GravarLogRtc(string sTabCFe, Model.LogCFe logcfe, LinearEstruturaXML.NFE.BaseNF.nfeProc objnfeProc, IDbConnection conn)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("replace into " + sTabCFe + "rtc (");
                sql.Append("caixa,num_nfce,rv,dt_doc,serie,");
                sql.Append("es1_cod,um,item,quant,gtin,cest,ncm,");
                sql.Append("v_item,cfop,cst_IBSCBS,cClassiTrib,");
                sql.Append("aliq_red_ibs,aliq_efetiva_ibs,aliq_red_cbs,aliq_efetiva_cbs,");
                sql.Append("vl_prod,bc_IBSCBS,aliq_IBSUF,vl_IBSUF,aliq_IBSMun,vl_IBSMun,");
                sql.Append("vl_IBS,Aliq_CBS,vl_CBS,vl_frete,vl_outras) VALUES ");
                int cont = 0;
                CultureInfo ptBR = CultureInfo.GetCultureInfo("pt-BR");

                foreach (var item in objnfeProc.NFe.infNFe.det)
                {
                    // -------------------------
                    // 1) Dados básicos
                    // -------------------------
                    string prodCod = item.prod?.cProd ?? "";
                    string prodUm = item.prod?.uCom ?? "";
                    // A missing nItem is stored as 0; a missing prod object turns the text fields
                    // into empty strings and the quantities into 0.
                    int item_num = string.IsNullOrEmpty(item.nItem) ? 0 : Convert.ToInt32(item.nItem);
                    decimal prodQuant = item.prod?.qCom ?? 0m;
                    string gtin = item.prod?.cEAN ?? "";
                    // 'SEM GTIN' in any letter case is stored as an empty gtin.
                    if (gtin.Equals("SEM GTIN", StringComparison.OrdinalIgnoreCase)) gtin = "";

                    string cest = item.prod?.CEST ?? "";
                    string ncm = item.prod?.NCM ?? "";

                    // -------------------------
                    // 2) Tributação e IBSCBS
                    // -------------------------
                    decimal vItem = item.vItem;
                    string cfop = item.prod?.CFOP ?? "";
                    decimal vProd = item.prod?.vProd ?? 0m;
                    decimal vFrete = item.prod?.vFrete ?? 0m;
                    // prod.vOutro fills vl_outras.
                    decimal vOutro = item.prod?.vOutro ?? 0m;
                    string cst = "";
                    string cClassTrib = "";

                    // Campos para IBSCBS
                    decimal bcIbsCbs;
                    decimal pIbsUf;
                    decimal vIbsUf;
                    decimal pIbsMun;
                    decimal vIbsMun;
                    decimal vIbs;
                    decimal pCbs;
                    decimal vCbs;
                    decimal aliqRedIbsUf;
                    decimal aliqEfetIbsUf;
                    decimal aliqRedCbs;
                    decimal aliqEfetCbs;

                    // Every IBS/CBS value restarts at 0 for each item, so an item without a group
                    // does not inherit the previous item's figures.
                    bcIbsCbs = 0;
                    pIbsUf = 0;
                    vIbsUf = 0;
                    pIbsMun = 0;
                    vIbsMun = 0;
                    vIbs = 0;
                    pCbs = 0;
                    vCbs = 0;
                    aliqRedIbsUf = 0;
                    aliqEfetIbsUf = 0;
                    aliqRedCbs = 0;
                    aliqEfetCbs = 0;

                    // Verifica se há grupo de IBSCBS e acessa corretamente
                    var grupoIbsCbs = item.imposto?.IBSCBS;

                    if (grupoIbsCbs != null)
                    {
                        cst = grupoIbsCbs.CST ?? "";
                        cClassTrib = grupoIbsCbs.cClassTrib ?? "";

                        // Base and IBS total are read only when gIBSCBS exists. The UF, municipal
                        // and CBS subgroups, and their gRed reductions, are each optional on their
                        // own.
                        if (grupoIbsCbs.gIBSCBS != null)
                        {
                            bcIbsCbs = grupoIbsCbs.gIBSCBS.vBC;
                            vIbs = grupoIbsCbs.gIBSCBS.vIBS;

                            // gIBSUF
                            if (grupoIbsCbs.gIBSCBS.gIBSUF != null)
                            {
                                pIbsUf = grupoIbsCbs.gIBSCBS.gIBSUF.pIBSUF;
                                vIbsUf = grupoIbsCbs.gIBSCBS.gIBSUF.vIBSUF;

                                // gRed (IBS UF)
                                if (grupoIbsCbs.gIBSCBS.gIBSUF.gRed != null)
                                {
                                    aliqRedIbsUf = grupoIbsCbs.gIBSCBS.gIBSUF.gRed.pRedAliq;
                                    aliqEfetIbsUf = grupoIbsCbs.gIBSCBS.gIBSUF.gRed.pAliqEfet;
                                }
                            }

                            // gIBSMun
                            if (grupoIbsCbs.gIBSCBS.gIBSMun != null)
                            {
                                pIbsMun = grupoIbsCbs.gIBSCBS.gIBSMun.pIBSMun;
                                vIbsMun = grupoIbsCbs.gIBSCBS.gIBSMun.vIBSMun;
                            }

                            // gCBS
                            if (grupoIbsCbs.gIBSCBS.gCBS != null)
                            {
                                pCbs = grupoIbsCbs.gIBSCBS.gCBS.pCBS;
                                vCbs = grupoIbsCbs.gIBSCBS.gCBS.vCBS;

                                // gRed (CBS)
                                if (grupoIbsCbs.gIBSCBS.gCBS.gRed != null)
                                {
                                    aliqRedCbs = grupoIbsCbs.gIBSCBS.gCBS.gRed.pRedAliq;
                                    aliqEfetCbs = grupoIbsCbs.gIBSCBS.gCBS.gRed.pAliqEfet;
                                }
                            }
                        }
                    }

                    // -------------------------
                    // 3) Monta o trecho SQL
                    // -------------------------
                    if (cont++ > 0)
                    {
                        sql.Append(",");
                    }

                    sql.Append("(");
                    sql.Append("'" + logcfe.caixa + "', ");
                    sql.Append(logcfe.num_cfe.ToString() + ", ");
                    sql.Append("'" + logcfe.rv + "', ");
                    sql.Append("'" + logcfe.dt_doc + "', ");
                    sql.Append(logcfe.serie + ", ");

                    // cod, um, item, quant
                    sql.Append("'" + EscaparSql(prodCod) + "', ");
                    sql.Append("'" + EscaparSql(prodUm) + "', ");
                    sql.Append(item_num.ToString() + ", ");
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(prodQuant.ToString("N3", ptBR), false) + ", ");

                    // gtin, cest, ncm
                    sql.Append("'" + EscaparSql(gtin) + "', ");
                    sql.Append("'" + EscaparSql(cest) + "', ");
                    sql.Append("'" + EscaparSql(ncm) + "', ");

                    // v_item, cfop, cst_IBSCBS, cClassiTrib
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vItem.ToString("N3", ptBR), false) + ", ");
                    sql.Append("'" + EscaparSql(cfop) + "', ");
                    sql.Append("'" + EscaparSql(cst) + "', ");
                    sql.Append("'" + EscaparSql(cClassTrib) + "', ");

                    // expansões IBSCBS
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(aliqRedIbsUf.ToString("N5", ptBR), false) + ", "); // red_ibs
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(aliqEfetIbsUf.ToString("N5", ptBR), false) + ", "); // efetiva_ibs
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(aliqRedCbs.ToString("N5", ptBR), false) + ", "); // red_cbs
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(aliqEfetCbs.ToString("N5", ptBR), false) + ", "); // efetiva_cbs

                    // valores
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vProd.ToString("N3", ptBR), false) + ", ");   // vl_prod
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(bcIbsCbs.ToString("N3", ptBR), false) + ", "); // bc_IBSCBS
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(pIbsUf.ToString("N5", ptBR), false) + ", "); // aliq_IBSUF
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vIbsUf.ToString("N3", ptBR), false) + ", "); // vl_IBSUF
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(pIbsMun.ToString("N5", ptBR), false) + ", "); // aliq_IBSMun
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vIbsMun.ToString("N3", ptBR), false) + ", "); // vl_IBSMun
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vIbs.ToString("N3", ptBR), false) + ", "); // vl_IBS
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(pCbs.ToString("N5", ptBR), false) + ", "); // Aliq_CBS
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vCbs.ToString("N3", ptBR), false) + ", "); // vl_CBS
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vFrete.ToString("N3", ptBR), false) + ", "); // vl_frete
                    sql.Append(TaltaBex.Model.clsGeralProcXml.gVgPt(vOutro.ToString("N3", ptBR), false)); // vl_outras
                    sql.Append(")");
                }

                // Execução, se houver registros
                if (cont > 0)
                {
                    EvneNex.Model.BaseModel.ExecutaQuery(sql.ToString(), conn, false);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Runs ProcessarInutilizacao on a new thread and returns at once; exceptions from that
        /// thread do not reach the caller.
        /// </summary>
        public void ProcessarInutilizacaoAsync(LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe objInut, int filial, int caixa, long rv)
        {
            Thread T = new Thread(() => ProcessarInutilizacao(objInut, filial, caixa, rv));
            T.Start();
        }
        
        /// <summary>
        /// Records every number in a voided range as a header with cod_sit '05' and no child rows,
        /// in the log table for the month of dhRecbto. A range already in that state returns
        /// without writing: all numbers present, the first at cod_sit 5, and no pis, trib or rtc
        /// rows. Otherwise each number's row is deleted and rewritten, and its child rows are
        /// removed; errors are rethrown.
        /// </summary>
        public void ProcessarInutilizacao(LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.retInutNFe objInut, int filial, int caixa, long rv)
        {
            try
            {
                string dtDoc = "";
                bDF = true;
                using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.MariaDB))
                {

                    // Only the first ten characters of dhRecbto, the date part, are parsed, so any
                    // time part is ignored.
                    DateTime dtinut = Convert.ToDateTime(objInut.infInut.dhRecbto.Substring(0, 10));

                    string cTabLogCfe = EvneNex.Services.NomesTabelaService.TabelaLogCfe(filial, dtinut);
                    TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, filial, cTabLogCfe);
                    long lnFinicial = objInut.infInut.nNFIni.Value;
                    long lnFinal = objInut.infInut.nNFFin.Value;
                    // The counts use the receipt-month table; header, pis and trib filter on
                    // num_cfe, while rtc uses its num_nfce column.
                    int totalRegs = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(cTabLogCfe, "caixa = '" + caixa.ToString("000") +
                      "' and num_cfe between " + lnFinicial + " and " + lnFinal +
                      " and serie = '" + objInut.infInut.serie.ToString() + "'", "count(*)", "N", "quant", "", conn));

                    int totalPis = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(cTabLogCfe + "pis", "caixa = '" + caixa.ToString("000") +
                      "' and num_cfe between " + lnFinicial + " and " + lnFinal +
                      " and serie = '" + objInut.infInut.serie.ToString() + "'", "count(*)", "N", "quant", "", conn));

                    int totaltrib = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(cTabLogCfe + "trib", "caixa = '" + caixa.ToString("000") +
                      "' and num_cfe between " + lnFinicial + " and " + lnFinal +
                      " and serie = '" + objInut.infInut.serie.ToString() + "'", "count(*)", "N", "quant", "", conn));

                    int totalrtc = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(cTabLogCfe + "rtc", "caixa = '" + caixa.ToString("000") +
                      "' and num_nfce between " + lnFinicial + " and " + lnFinal +
                      " and serie = '" + objInut.infInut.serie.ToString() + "'", "count(*)", "N", "quant", "", conn));

                    int cod_sitatual = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(cTabLogCfe, "caixa = '" + caixa.ToString("000") +
                      "' and num_cfe = " + lnFinicial + 
                      " and serie = '" + objInut.infInut.serie.ToString() + "'", "cod_sit", "N", "cod_sit", "", conn));

                    // Example: range 101-105 counts as done only with five header rows, the row
                    // for 101 at cod_sit 5 ('05' read as a number), and no pis, trib or rtc rows
                    // in the range.
                    if (totalRegs != 0 && totalRegs == lnFinal - lnFinicial + 1 && totalPis == 0 && totaltrib == 0 && cod_sitatual == 5 && totalrtc == 0)
                        return;

                    for (long i = lnFinicial; i <= lnFinal; i++)
                    {
                        TaltaBex.Model.LogCFe logcfe = new TaltaBex.Model.LogCFe();
                        dtDoc = dtinut.ToString("yyyy-MM-dd");

                        // dt_doc for each number comes from the nearest lower number with the same
                        // caixa and serie, so a voided number takes the date of the document
                        // before it. When there is none, the receipt date is used.
                        string dtBuscaInut = EvneNex.DB.DBHelper.LerNome(cTabLogCfe, "caixa = '" + caixa.ToString("000")
                                        + "' and num_cfe < " + i.ToString() + " and serie = '" + objInut.infInut.serie.ToString() +"' order by num_cfe desc limit 1", 
                        "dt_doc", "C", "", "", conn);
                        if (string.IsNullOrEmpty(dtBuscaInut))
                        {
                            // dtDoc holds the receipt date here, so this recomputes the receipt
                            // month's table.
                            cTabLogCfe = EvneNex.Services.NomesTabelaService.TabelaLogCfe(filial, Convert.ToDateTime(dtDoc));
                            TaltaBex.Model.clsGeralProcXml.CriarTabelasLog(1, filial, cTabLogCfe);

                            dtBuscaInut = EvneNex.DB.DBHelper.LerNome(cTabLogCfe, "caixa = '" + caixa.ToString("000")
                                + "' and num_cfe < " + i.ToString() + " and serie = '" + objInut.infInut.serie.ToString() +"' order by num_cfe desc limit 1", "dt_doc", "C", "", "", conn);
                            if (string.IsNullOrEmpty(dtBuscaInut))
                            {
                                // Still nothing found, so the table and date fall back to the
                                // receipt month and date.
                                cTabLogCfe = EvneNex.Services.NomesTabelaService.TabelaLogCfe(filial, dtinut);
                                dtDoc = dtinut.ToString("yyyy-MM-dd");
                            }
                            else
                            {
                                dtDoc = Convert.ToDateTime(dtBuscaInut).ToString("yyyy-MM-dd");
                            }
                        }
                        else
                        {
                            dtDoc = Convert.ToDateTime(dtBuscaInut).ToString("yyyy-MM-dd");
                        }

                        logcfe.dt_doc = dtDoc;
                        logcfe.NomeTabela = cTabLogCfe;


                        logcfe.caixa = caixa.ToString("000");
                        logcfe.num_cfe = i;

                        int.TryParse(objInut.infInut.serie.ToString(), out int iserie);
                        logcfe.serie = iserie.ToString();
                        logcfe.cod_mod = objInut.infInut.mod.ToString();
                        
                        logcfe.cod_sit = "05";
                        logcfe.rv = rv.ToString("000000");
                        // Removes any earlier row for the number, whatever its dt_doc, before
                        // Gravar writes the '05' row.
                        EvneNex.Model.BaseModel.ExecutaQuery("delete from " + cTabLogCfe + " where caixa = '" + caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and serie = '" + logcfe.serie + "'", conn, false);
                        logcfe.Gravar(true, true);
                        // Child rows are deleted after the header is written, without a dt_doc
                        // filter.
                        EvneNex.Model.BaseModel.ExecutaQuery("delete from " + cTabLogCfe + "trib where caixa = '" + caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and serie = '" + logcfe.serie + "'", conn, false);
                        EvneNex.Model.BaseModel.ExecutaQuery("delete from " + cTabLogCfe + "pis where caixa = '" + caixa.ToString("000") + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and serie = '" + logcfe.serie + "'", conn, false);
                        EvneNex.Model.BaseModel.ExecutaQuery("delete from " + cTabLogCfe + "rtc where caixa = '" + caixa.ToString("000") + "' and num_nfce = " + logcfe.num_cfe.ToString() + " and serie = '" + logcfe.serie + "'", conn, false);
                    }                    
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns a table name not yet in the database. It joins the prefix (tabtemp when blank)
        /// and a random number from 1 to 499,999,999 padded to nine digits, e.g. tabtemp000012345,
        /// drawing again while TabelaExiste reports the name taken. Any exception yields plain
        /// 'tabtemp' without the existence check.
        /// </summary>
        public string TabelaTemporaria(string sTab = "")
        {
            string stemp = "";

            try
            {
                if (sTab.Trim() == "")
                    sTab = "tabtemp";

                do
                {
                    stemp = sTab + random.Next(1, 500000000).ToString("000000000");
                }while (EvneNex.Model.BaseModel.TabelaExiste(stemp));

                return stemp;
            }
            catch (Exception)
            {
                return "tabtemp";
            }
        }

        /// <summary>
        /// Doubles backslashes, then single quotes, for text placed inside quoted SQL literals:
        /// it's becomes it''s and a\b becomes a\\b. Null comes back as null, which string
        /// concatenation then treats as empty.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            if (valor == null) return valor;
            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Copies ICMS data into DadosProd by testing the groups in a fixed order: ICMS00, 20, 40,
        /// 51, 60, 61, ICMSSN102 and ICMSSN500. Each test sits in its own try, so an absent group,
        /// which throws on .CST, is skipped silently; when several groups are present, the last one
        /// wins. A two-character CST gets the origin in front, so orig '0' and CST '00' give '000';
        /// CSOSN values are copied without it.
        /// </summary>
        public static void RetDadosProd(LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.Tributacao.ICMS grpICMS, ref TaltaBex.Model.clsDadosProd DadosProd, string dadosCFOP = "")
        {
            try
            {
                // A group whose CST is an empty string is also treated as absent.
                if (grpICMS.ICMS00.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS00.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS00.orig + DadosProd.sCST;
                    DadosProd.bc_icms = (double)grpICMS.ICMS00.vBC;
                    DadosProd.pICMS = (double)grpICMS.ICMS00.pICMS;
                    DadosProd.vICMS = (double)grpICMS.ICMS00.vICMS;
                    DadosProd.vFCP = (double)grpICMS.ICMS00.vFCP;
                    DadosProd.pFCP = (double)grpICMS.ICMS00.pFCP;
                }
            }
            catch
            { }
            try
            {
                if (grpICMS.ICMS20.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS20.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS20.orig + DadosProd.sCST;
                    DadosProd.bc_icms = (double)grpICMS.ICMS20.vBC;
                    DadosProd.pICMS = (double)grpICMS.ICMS20.pICMS;
                    DadosProd.vICMS = (double)grpICMS.ICMS20.vICMS;
                    DadosProd.vFCP = (double)grpICMS.ICMS20.vFCP;
                    DadosProd.pFCP = (double)grpICMS.ICMS20.pFCP;
                }
            }
            catch
            { }

            try
            {
                // ICMS40, ICMS51, ICMS60 and the two CSOSN groups carry no ICMS amounts here:
                // base, rate, value and FCP are all set to 0.
                if (grpICMS.ICMS40.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS40.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS40.orig + DadosProd.sCST;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch
            { }

            try
            {
                if (grpICMS.ICMS51.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS51.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS51.orig + DadosProd.sCST;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch
            { }
            try
            {
                if (grpICMS.ICMS60.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS60.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS60.orig + DadosProd.sCST;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch
            { }

            try
            {
                if (grpICMS.ICMS61.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS61.CST;
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS61.orig + DadosProd.sCST;
                    // ICMS61 sets only the CST and the rate: 0 for CFOP 5656, otherwise
                    // adRemICMSRet. Base, value and FCP keep whatever DadosProd held before.
                    if(dadosCFOP == "5656")
                    {
                        DadosProd.pICMS = 0;
                    }
                    else
                    {
                        DadosProd.pICMS = (double)grpICMS.ICMS61.adRemICMSRet;
                    }
                }
            }
            catch (Exception)
            { }

            try
            {
                if (grpICMS.ICMSSN102.CSOSN != "")
                {
                    DadosProd.sCST = grpICMS.ICMSSN102.CSOSN;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch
            { }
            try
            {
                if (grpICMS.ICMSSN500.CSOSN != "")
                {
                    DadosProd.sCST = grpICMS.ICMSSN500.CSOSN;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch
            { }
        }

    }// Fim da classe
}
