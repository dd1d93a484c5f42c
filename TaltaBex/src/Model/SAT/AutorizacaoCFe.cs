/*
 * Turns one authorized SAT CF-e sale into rows of per-store monthly log tables: the parsed XML
 * fills a header row, a per-item ICMS table, a PIS/COFINS table and an IBS/CBS item table.
 * Processar runs every step in a fixed order. Item data is first staged in two scratch tables,
 * whose names are kept in fields so that the later writer methods can copy from them. The shared
 * logcfe object carries the key columns (caixa, num_cfe, dt_doc, serie, rv, chv_cfe) from the
 * header write into each later delete and insert.
 */
using LinearEstruturaXML.Model.SatFiscal.BaseCFe;
using LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes;
using TaltaBex.Interfaces.SAT;
using TaltaBex.Model.CFe;
using TaltaBex.Model.Enum;
using System;
using System.Xml.Serialization;
using System.Xml;
using EvneNex;
using EvneNex.Model;
using LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes.Tributacao;
using EvneNex.DB;

namespace TaltaBex.Model.SAT
{
    /// <summary>
    /// Processes authorization CF-e documents. An instance holds state between calls inside one
    /// Processar run, so its methods must be called in the order Processar uses.
    /// </summary>
    public class AutorizacaoCFe : IProcessamentoAutorizacaoCFe
    {
        /// <summary>
        /// Filled by GravarLogCFe. GravarLogCFeTrib, GravarLogCFePis and CarregarDadosFiscais then
        /// read its key values, so GravarLogCFe must run first.
        /// </summary>
        private LogCFe logcfe = new LogCFe();
        /// <summary>
        /// Set at the start of Processar. CarregarDadosFiscais creates and fills this table, the
        /// Trib and Pis writers copy from it, and Processar drops it at the end.
        /// </summary>
        private string nomeTabelaTemporaria = "";
        /// <summary>
        /// Given a fresh "tmp_rtc_" plus 32-hex-digit GUID name by CarregarDadosFiscaisRTC.
        /// GravarLogRTC copies from it and then drops it.
        /// </summary>
        private string nomeTabelaTemporariaRTC = "";

        /// <summary>
        /// Returns false when the XML is missing, cannot be deserialized, has a non-numeric
        /// year-month part, or fails validation. Any exception is rethrown. True means every log
        /// table was written.
        /// </summary>
        public bool Processar(DadosVenda _dados)
        {
            try
            {
                DadosRetornoCFe _d = new DadosRetornoCFe();
                ValidacaoCFe _v = new ValidacaoCFe();
                CFeProc _objCFe;

                // The name is taken before any table work because CarregarDadosFiscais uses it for
                // CREATE and the writers use it for SELECT.
                nomeTabelaTemporaria = _d.RetornarTabelaTemporaria();

			    XmlDocument _xmlDocCFe = _d.RetornarXMLDocument(_dados);

			    if (_xmlDocCFe == null)
			    { return false; }

			    _objCFe = _d.RetornarXMLDeserializado_Autorizacao(_xmlDocCFe);
			    if (_objCFe == null)
			    { return false; }

			    // Takes the four characters at zero-based positions 5 to 8 of the infCFe Id.
			    // Id.Substring(5, 4) throws if the Id is shorter than 9 characters.
			    string _anoMesCFe = _objCFe.CFe.infCFe.Id.Substring(5, 4);
			    if (!SomenteDigitos(_anoMesCFe))
			    { return false; }

			    // The table name has a 3-digit store and 4 characters from the Id. For example,
			    // store 7 and "2403" give "log007cfe2403". The Trib, Pis and RTC writers append
			    // suffixes to this name, and the digit check above keeps other text out of it.
			    _dados.NomeTabelaLogCFe = "log" + _dados.Loja.ToString("000") + "cfe" + _anoMesCFe;
			    // Log tables must exist before validation and the writes below use them.
			    clsGeralProcXml.CriarTabelasLog(1, _dados.Loja, _dados.NomeTabelaLogCFe);
				    
			    if(!_v.ValidarCFe(TipoXMLEnum.Autorizacao, _dados, _objCFe))
			    { return false; }
			
			    // Must precede the other writes because it fills logcfe, whose key fields every
			    // later delete and insert uses.
			    GravarLogCFe(_dados, _objCFe);

			    // Fills the scratch table and updates the header totals. GravarLogCFeTrib and
			    // GravarLogCFePis select from that table, so they must come after this call.
			    CarregarDadosFiscais(_dados, _objCFe);
			
			    GravarLogCFeTrib(_dados, _objCFe);
			    GravarLogCFePis(_dados, _objCFe);
			
                // The RTC scratch table is built here and consumed and dropped by GravarLogRTC, so
                // these two calls stay paired.
                CarregarDadosFiscaisRTC(_dados, _objCFe);
                GravarLogRTC(_dados, _objCFe);
			
                if (!string.IsNullOrEmpty(nomeTabelaTemporaria))
				    BaseModel.ExecutaQuery("drop table if exists " + nomeTabelaTemporaria);

                return true;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace. Callers get the exception rather than a
                // false return.
                throw;
            }
		}

        /// <summary>
        /// Writes the header row through logcfe.Gravar and returns its result. A second call for
        /// the same document overwrites the same logcfe instance.
        /// </summary>
        public bool GravarLogCFe(DadosVenda _dados, CFeProc _objCFe)
        {
            logcfe.NomeTabela = _dados.NomeTabelaLogCFe;

            // Drops the first three characters of the Id, leaving the access key.
            logcfe.chv_cfe = _objCFe.CFe.infCFe.Id.Substring(3);
            logcfe.caixa = _dados.Caixa.ToString("000");
            logcfe.num_cfe = Convert.ToInt64(_objCFe.CFe.infCFe.ide.nCFe);
            // dEmi is expected as yyyyMMdd. For example, "20240315" is rebuilt as "2024-03-15",
            // parsed, then reformatted. Fewer than 8 characters makes Substring throw.
            logcfe.dt_doc = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(_objCFe.CFe.infCFe.ide.dEmi.Substring(0, 4) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(4, 2) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(6, 2)));
            logcfe.dt_mov = logcfe.dt_doc;
            logcfe.serie = _dados.Serie.ToString();
            logcfe.cod_mod = _objCFe.CFe.infCFe.ide.mod;
            logcfe.cod_sit = "00";
            logcfe.vl_cfe = Convert.ToDouble(_objCFe.CFe.infCFe.total.vCFe);
            logcfe.vl_pis = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vPIS);
            logcfe.vl_cofins = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vCOFINS);
            logcfe.vl_desc = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vDesc);
            logcfe.vl_merc = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vProd);
            logcfe.vl_out_da = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vOutro);
            logcfe.vl_icms = Convert.ToDouble(_objCFe.CFe.infCFe.total.ICMSTot.vICMS);
            // The payment indicator, the situation code "00" and the ICMS base equal to the whole
            // CF-e value are fixed for every authorization.
            logcfe.indpag = 1;
            logcfe.bc_icms = logcfe.vl_cfe;
            logcfe.rv = _dados.NumeroRV.ToString("000000");
            logcfe.nr_sat = _objCFe.CFe.infCFe.ide.nserieSAT;
            // Uses the key, situation, date, rv and caixa just set, so it must stay after those
            // assignments.
            logcfe.nfe_devol = Util.RetNFeDevol(_dados.Loja, logcfe.cod_sit, logcfe.chv_cfe, logcfe.dt_doc, logcfe.rv, logcfe.caixa);

            // Null-conditional chains with 0 as fallback let documents without an IBSCBSTot group
            // still log zeros. CarregarDadosFiscais later overwrites these columns, setting
            // vl_tot_cfe from vNFTot rather than vCFe.
            logcfe.bc_IBSCBS = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.vBCIBSCBS ?? 0m);
            logcfe.vl_IBSUF = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.gIBSUF?.vIBSUF ?? 0m);
            logcfe.vl_IBSMun = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.gIBSMun?.vIBSMun ?? 0m);
            logcfe.vl_IBS = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.vIBS ?? 0m);
            logcfe.vl_CBS = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gCBS?.vCBS ?? 0m);
            logcfe.vl_tot_cfe = Convert.ToDouble(_objCFe?.CFe?.infCFe?.total?.vCFe ?? 0m);

            return logcfe.Gravar();
        }

        /// <summary>
        /// Replaces the PIS/COFINS item rows for this document with copies from the scratch table.
        /// vl_bc is copied from vl_opr, and es1_cod from codprod.
        /// </summary>
        public bool GravarLogCFePis(DadosVenda _dados, CFeProc _objCFe)
        {
            // The delete makes a re-run for the same caixa, number, date and serie leave one set
            // of rows. The serie goes through Convert.ToInt32, so "01" becomes '1'. The insert
            // below writes the serie unquoted.
            string _sql = "delete from " + _dados.NomeTabelaLogCFe + "pis where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + Convert.ToInt32(logcfe.serie).ToString() + "'";
            BaseModel.ExecutaQuery(_sql);

            _sql = "replace into " + _dados.NomeTabelaLogCFe + "pis (caixa, num_cfe, dt_doc, serie, item, es1_cod, es1_piscofins, cst_pis, cfop, vl_opr, vl_desc, vl_bc, aliq_pis, vl_pis, aliq_cofins, vl_cofins, natrec, es1_tributacao, vl_icms, rv, chv_cfe, vl_frete)";
            _sql += " select '" + logcfe.caixa + "' as caixa, " + logcfe.num_cfe.ToString() + " as num_cfe, '" + logcfe.dt_doc + "' as dt_doc, " + logcfe.serie + " as serie, ";
            _sql += "item, codprod, es1_piscofins, cst_pis, cfop, (vl_opr) as vl_opr, (vl_desc) as vl_desc, (vl_opr) as vl_bc, aliq_pis, (vl_pis) as vl_pis, ";
            _sql += "aliq_cofins, (vl_cofins) as vl_cofins, natrec, es1_tributacao, vl_icms, '" + logcfe.rv + "' as rv, '" + logcfe.chv_cfe + "' as chv_cfe, vl_frete from " + nomeTabelaTemporaria;
            // Returns the result of the insert only. The delete result is ignored.
            return BaseModel.ExecutaQuery(_sql);
        }

        /// <summary>
        /// Replaces the ICMS item rows for this document, using the same delete-then-copy pattern
        /// as GravarLogCFePis but with the ICMS, FCP, unit and quantity columns.
        /// </summary>
        public bool GravarLogCFeTrib(DadosVenda _dados, CFeProc _objCFe)
        {
            string _sql = "delete from " + _dados.NomeTabelaLogCFe + "trib where caixa = '" + logcfe.caixa.PadLeft(3, '0') + "' and num_cfe = " + logcfe.num_cfe.ToString() + " and dt_doc = '" + logcfe.dt_doc + "' and serie = '" + Convert.ToInt32(logcfe.serie).ToString() + "'";
            BaseModel.ExecutaQuery(_sql);

            _sql = "replace into " + _dados.NomeTabelaLogCFe + "trib (caixa,num_cfe,dt_doc,serie,cst_icms,cfop,aliq_icms,vl_opr,vl_bc_icms,vl_icms,vl_fcp,aliq_fcp,codprod,um,item,quant, rv, chv_cfe, vl_frete) " +
                    " select '" + logcfe.caixa + "' as caixa, " + logcfe.num_cfe.ToString() + " as num_cfe, '" + logcfe.dt_doc + "' as dt_doc, " + logcfe.serie + " as serie, ";
            _sql += "CST_ICMS, CFOP, ALIQ_ICMS, (VL_OPR) as VL_OPR, (VL_BC_ICMS) as VL_BC_ICMS, (VL_ICMS) as VL_ICMS, (VL_FCP) as vl_fcp, aliq_fcp, codprod, um, item, quant, '" + logcfe.rv + "' as rv, '" + logcfe.chv_cfe + "' as chv_cfe, vl_frete ";
            _sql += "from " + nomeTabelaTemporaria;
            return BaseModel.ExecutaQuery(_sql);
        }

        /// <summary>
        /// Builds one scratch row per item whose resolved product exists in es1 for the store. It
        /// sums item PIS and COFINS, then writes those sums and the IBS/CBS document totals into
        /// the header row. Always returns true.
        /// </summary>
        private bool CarregarDadosFiscais(DadosVenda _dados, CFeProc _objCFe)
        {
            string engine = EvneNex.Repositorio.Ini.Engine;
            // Column order matters: the INSERT in the loop uses positional VALUES with no column
            // list, so its 28 values must follow this declaration exactly.
            string _sql = "create table if not exists " + nomeTabelaTemporaria + " (cst_icms varchar(3), cfop varchar(4), aliq_icms decimal (16,3), ";
            _sql += "vl_opr decimal (16,3), vl_desc decimal (16,3), vl_bc_icms decimal (16,3), vl_icms decimal (16,3), cst_pis varchar(3), ";
            _sql += "es1_piscofins smallint(3), aliq_pis decimal(16,5), vl_pis decimal(16,2), aliq_cofins decimal(16,5), vl_cofins decimal(16,2), natrec varchar(3), ";
            _sql += "vl_fcp decimal(16,3) not null default 0, aliq_fcp decimal(16,3) not null default 0,";
            _sql += "codprod int(10), um varchar(3), item smallint(3), quant decimal(16,3), es1_tributacao varchar(3), vl_frete decimal(16,3) not null default 0, ";
            _sql += "bc_ibscbs decimal(16,3) not null default 0, vl_ibsuf decimal(16,3) not null default 0, vl_ibsmun decimal(16,3) not null default 0, vl_ibs decimal(16,3) not null default 0, vl_cbs decimal(16,3) not null default 0, vl_tot_cfe decimal(16,3) not null default 0 ) engine=" + engine;
            EvneNex.Model.BaseModel.ExecutaQuery(_sql);

            decimal _tot_bc, _tot_vl_ibsuf, _tot_vl_ibsmun, _tot_vl_ibs, _tot_vl_cbs, _vNFTot;
            // Document-level IBS/CBS totals, with 0 when a group is absent. They go to the header
            // update after the loop.
            _tot_bc = _objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.vBCIBSCBS ?? 0m;
            _tot_vl_ibsuf = _objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.gIBSUF?.vIBSUF ?? 0m;
            _tot_vl_ibsmun = _objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.gIBSMun?.vIBSMun ?? 0m;
            _tot_vl_ibs = _objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gIBS?.vIBS ?? 0m;
            _tot_vl_cbs = _objCFe?.CFe?.infCFe?.total?.IBSCBSTot?.gCBS?.vCBS ?? 0m;
            _vNFTot = _objCFe?.CFe?.infCFe?.total?.vNFTot ?? 0m;

            double pPIS = 0.00; double pCOFINS = 0.00;
            string cCST_PC = ""; string cNat = "";
            double _VBASECAL = 0.00; double vPIS = 0.00; int iES1_PIS = 0; double vCOFINS = 0.00;
            decimal _ibs_ck_base, _ibs_ck_uf, _ibs_ck_mun, _ibs_ck_ibs, _ibs_ck_cbs;
            // These stay zero through the loop. Each scratch row gets 0 in the five IBS/CBS
            // columns and the document total vNFTot in vl_tot_cfe.
            _ibs_ck_base = _ibs_ck_uf = _ibs_ck_mun = _ibs_ck_ibs = _ibs_ck_cbs = 0m;

            double _PIS = 0, _COFINS = 0;
            // det must not be null, or the foreach throws.
            foreach (det detalhe in _objCFe.CFe.infCFe.det)
            {
                clsDadosProd _prod = new clsDadosProd();
                string es1_tributacao = "";

                double _codProduto = RetornarCodProduto(_objCFe, detalhe);

                _sql = "select es1.es1_pisconfins as es1aliq, es1.es1_cstpis as es1cst, es1.pis_natreceita as es1nat, ";
                _sql += "es1k.es1_piscofins as antaliq, es1k.es1_cstpis as antcst, es1k.pis_natreceita as antnat ";
                _sql += "from es1 left join es1k on es1.es1_cod = es1k.es1_cod and es1.es1_empresa = es1k.es1_empresa ";
                // The es1k join only matches a row whose inicio..termino range contains the
                // emission date. That dated row, when present, overrides the current es1 PIS
                // settings below.
                _sql += "and '" + string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(_objCFe.CFe.infCFe.ide.dEmi.Substring(0, 4) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(4, 2) + "-" + _objCFe.CFe.infCFe.ide.dEmi.Substring(6, 2))) + "' between es1k.inicio and es1k.termino ";
                _sql += "where es1.es1_cod = " + _codProduto + " and es1.es1_empresa = " + _dados.Loja.ToString() + "";

                System.Data.DataTable _dt1 = BaseModel.ExecutaQueryDT(_sql);

                // An item whose product is not in es1 for this store is skipped. It gets no
                // scratch row and adds nothing to the PIS/COFINS totals.
                if (_dt1.Rows.Count > 0)
                {
                    System.Data.DataRow dr = _dt1.Rows[0];

                    double _prod_vdesc = Convert.ToDouble(detalhe.prod.vDesc) + Convert.ToDouble(detalhe.prod.vRatDesc);
                    // The item value is vProd minus (vDesc + vRatDesc), plus vOutro, vRatAcr and
                    // _prod.vFrete. For example, 50 - (5 + 1) + 2 + 0 = 46 plus the freight field.
                    // This value is both the PIS/COFINS base and vl_opr.
                    double _prod_vbruto = Convert.ToDouble(detalhe.prod.vProd) - _prod_vdesc + Convert.ToDouble(detalhe.prod.vOutro) + Convert.ToDouble(detalhe.prod.vRatAcr) + _prod.vFrete;

                    if (!(dr["antaliq"] is System.DBNull))
                    {
                        iES1_PIS = Convert.ToInt32(clsGeralProcXml.VerficaNulo(dr["antaliq"], "N"));
                        // The rate code chosen from es1k or es1 indexes st_piscofins. tab_valor
                        // gives the PIS rate and tab_cofins the COFINS rate.
                        pPIS = Convert.ToDouble(DBHelper.LerNome("st_piscofins", "tab_cod = " + iES1_PIS, "tab_valor", "N"));
                        pCOFINS = Convert.ToDouble(DBHelper.LerNome("st_piscofins", "tab_cod = " + iES1_PIS, "tab_cofins", "N"));
                        cCST_PC = Convert.ToString(clsGeralProcXml.VerficaNulo(dr["antcst"].ToString(), "N"));
                        cNat = Convert.ToString(clsGeralProcXml.VerficaNulo(dr["antnat"].ToString(), "N"));
                    }
                    else
                    {
                        iES1_PIS = Convert.ToInt32(clsGeralProcXml.VerficaNulo(dr["es1aliq"], "N"));
                        pPIS = Convert.ToDouble(DBHelper.LerNome("st_piscofins", "tab_cod = " + dr["es1aliq"].ToString(), "tab_valor", "N"));
                        pCOFINS = Convert.ToDouble(DBHelper.LerNome("st_piscofins", "tab_cod = " + dr["es1aliq"].ToString(), "tab_cofins", "N"));
                        cCST_PC = Convert.ToString(clsGeralProcXml.VerficaNulo(dr["es1cst"].ToString(), "N"));
                        cNat = Convert.ToString(clsGeralProcXml.VerficaNulo(dr["es1nat"].ToString(), "N"));
                    }

                    _VBASECAL = _prod_vbruto;
                    vPIS = 0;
                    vCOFINS = 0;

                    // Only CST "001" and "002" produce values. Any other CST leaves both at 0. For
                    // example, a base of 100 with rate 1.65 gives 100 * 1.65 / 100 = 1.65 before
                    // Moeda.
                    if (cCST_PC.Equals("001") || cCST_PC.Equals("002"))
                    {
                        vPIS = clsGeralProcXml.Moeda(_VBASECAL * pPIS / 100 , 2);
                        vCOFINS = clsGeralProcXml.Moeda((_VBASECAL * pCOFINS / 100), 2);
                    }

                    _PIS += vPIS;
                    _COFINS += vCOFINS;
                    // Two lookups: es1 gives the product's es1_tributacao code, which then selects
                    // codpdv from icms. That codpdv is what is stored.
                    es1_tributacao = DBHelper.LerNome("es1", "es1_cod = " + _codProduto + " and es1_empresa = " + _dados.Loja.ToString(), "es1_tributacao");
                    es1_tributacao = DBHelper.LerNome("icms", "codigo = " + es1_tributacao, "codpdv");

                    //Dados Produtos - ICMS
                    RetDadosProd(detalhe.imposto.ICMS, ref _prod);
                    // When a rate exists but no base came from RetDadosProd (the ICMS00 path never
                    // sets bc_icms), the item value becomes the ICMS base.
                    if (_prod.pICMS > 0 && _prod.bc_icms == 0)
                        _prod.bc_icms = _prod_vbruto;

                    // Text fields pass through EscaparSql and numbers through gVgPt before
                    // concatenation. The value order mirrors the CREATE TABLE above.
                    _sql = "insert into " + nomeTabelaTemporaria + " values ('" + EscaparSql(_prod.sCST) + "', '" + EscaparSql(Convert.ToString(detalhe.prod.CFOP)) + "', " + clsGeralProcXml.gVgPt(_prod.pICMS.ToString()) + ", " + clsGeralProcXml.gVgPt(_prod_vbruto.ToString()) + ", " + clsGeralProcXml.gVgPt(detalhe.prod.vDesc.ToString()) + ", " + clsGeralProcXml.gVgPt(_prod.bc_icms.ToString()) + ", " + clsGeralProcXml.gVgPt(_prod.vICMS.ToString()) + ", '" + EscaparSql(cCST_PC) + "', " + iES1_PIS + ", " + clsGeralProcXml.gVgPt(pPIS.ToString()) + ", " + clsGeralProcXml.gVgPt(vPIS.ToString()) + ", " + clsGeralProcXml.gVgPt(pCOFINS.ToString()) + ", " + clsGeralProcXml.gVgPt(vCOFINS.ToString()) + ", '" + EscaparSql(cNat) + "', " + clsGeralProcXml.gVgPt(_prod.vFCP.ToString()) + ", " + clsGeralProcXml.gVgPt(_prod.pFCP.ToString()) + ", " + _codProduto + ", '" + EscaparSql(Convert.ToString(detalhe.prod.uCom)) + "', " + detalhe.nItem + ", " + clsGeralProcXml.gVgPt(detalhe.prod.qCom.ToString()) + ", '" + EscaparSql(es1_tributacao) + "'," + clsGeralProcXml.gVgPt(_prod.vFrete.ToString()) + ", " + clsGeralProcXml.gVgPt(_ibs_ck_base.ToString()) + ", " + clsGeralProcXml.gVgPt(_ibs_ck_uf.ToString()) + ", " + clsGeralProcXml.gVgPt(_ibs_ck_mun.ToString()) + ", " + clsGeralProcXml.gVgPt(_ibs_ck_ibs.ToString()) + ", " + clsGeralProcXml.gVgPt(_ibs_ck_cbs.ToString()) + ", " + clsGeralProcXml.gVgPt(_vNFTot.ToString()) + ")";
                    BaseModel.ExecutaQuery(_sql);
                }
            }
			// Overwrites the header totals written by GravarLogCFe with the summed item PIS/COFINS
			// and the IBS/CBS totals. Rows are matched by serie, rv and num_cfe only.
			_sql = "update " + _dados.NomeTabelaLogCFe + " set vl_pis = " + clsGeralProcXml.gVgPt(clsGeralProcXml.Moeda(_PIS, 2).ToString()) + ", vl_cofins = " + clsGeralProcXml.gVgPt(clsGeralProcXml.Moeda(_COFINS, 2).ToString()) + ", cod_sit = '" + logcfe.cod_sit + "',";
			_sql += " bc_IBSCBS = " + clsGeralProcXml.gVgPt(_tot_bc.ToString()) + ", vl_IBSUF = " + clsGeralProcXml.gVgPt(_tot_vl_ibsuf.ToString()) + ", vl_IBSMun = " + clsGeralProcXml.gVgPt(_tot_vl_ibsmun.ToString()) + ", vl_IBS = " + clsGeralProcXml.gVgPt(_tot_vl_ibs.ToString()) + ", vl_CBS = " + clsGeralProcXml.gVgPt(_tot_vl_cbs.ToString()) + ", vl_tot_cfe = " + clsGeralProcXml.gVgPt(_vNFTot.ToString());
			_sql += " where serie = '" + logcfe.serie + "' and rv = '" + logcfe.rv + "' and num_cfe = " + logcfe.num_cfe.ToString();
			BaseModel.ExecutaQuery(_sql);
            return true;
        }

        /// <summary>
        /// Writes one RTC scratch row per item, with no es1 lookup. es1_cod is the raw cProd, or 0
        /// when it is not an integer, unlike the resolved code used by CarregarDadosFiscais.
        /// </summary>
        private bool CarregarDadosFiscaisRTC(DadosVenda _dados, CFeProc _objCFe)
        {
            nomeTabelaTemporariaRTC = "tmp_rtc_" + Guid.NewGuid().ToString("N");
            // The 26 columns here are filled positionally by the INSERT below, and GravarLogRTC
            // selects them by name.
            BaseModel.ExecutaQuery("create table if not exists " + nomeTabelaTemporariaRTC + " (es1_cod int(10), um varchar(3), item smallint(3), quant decimal(16,3), gtin varchar(14), cest varchar(7), ncm varchar(8), v_item decimal(16,3), cfop varchar(4), cst_IBSCBS varchar(10), cClassiTrib varchar(20), aliq_red_ibs decimal(16,5), aliq_efetiva_ibs decimal(16,5), aliq_red_cbs decimal(16,5), aliq_efetiva_cbs decimal(16,5), vl_prod decimal(16,3), bc_IBSCBS decimal(16,3), aliq_IBSUF decimal(16,5), vl_IBSUF decimal(16,3), aliq_IBSMun decimal(16,5), vl_IBSMun decimal(16,3), vl_IBS decimal(16,3), Aliq_CBS decimal(16,5), vl_CBS decimal(16,3), vl_frete decimal(16,3) not null default 0, vl_outras decimal(16,3) ) engine=" + EvneNex.Repositorio.Ini.Engine);

            foreach (det detalhe in _objCFe.CFe.infCFe.det)
            {
                int _codProduto;
                int.TryParse(Convert.ToString(detalhe.prod.cProd), out _codProduto);
                string _um     = Convert.ToString(detalhe.prod.uCom);
                int    _item   = Convert.ToInt32(detalhe.nItem);
                decimal _quant = Convert.ToDecimal(detalhe.prod.qCom);
                // "SEM GTIN" in any letter case is stored as an empty GTIN.
                string _gtin   = string.Equals(Convert.ToString(detalhe.prod.cEAN), "SEM GTIN", StringComparison.OrdinalIgnoreCase) ? "" : Convert.ToString(detalhe.prod.cEAN);
                string _cest   = Convert.ToString(detalhe.prod.CEST);
                string _ncm    = Convert.ToString(detalhe.prod.NCM);
                decimal _v_item = SafeDec(detalhe.prod.vProd);
                decimal _vl_frete;
                // Freight is always written as 0 in the RTC rows.
                _vl_frete       = default(decimal);
                decimal _vl_out = SafeDec(detalhe.prod.vOutro);
                decimal _v_item_rtc = detalhe.vItem;
                // v_item takes the item's vItem, falling back to vProd when vItem is zero. vl_prod
                // always gets vProd.
                if (_v_item_rtc == 0m) _v_item_rtc = _v_item;
                string _cfop    = Convert.ToString(detalhe.prod.CFOP);
                string _cst_ibs = "";
                string _class   = "";
                decimal _bc, _p_uf, _vl_uf, _p_mun, _vl_mun, _vl_ibs, _p_cbs, _vl_cbs, _p_red_uf, _p_eff_uf, _p_red_cbs, _p_eff_cbs;
                // Every group below is optional. Any level that is null leaves its values at 0, so
                // an item without IBSCBS still gets a row with zeros and empty CST and class.
                _bc = _p_uf = _vl_uf = _p_mun = _vl_mun = _vl_ibs = _p_cbs = _vl_cbs = _p_red_uf = _p_eff_uf = _p_red_cbs = _p_eff_cbs = default(decimal);

                IBSCBS _ibscbs = detalhe.imposto?.IBSCBS;
                if (_ibscbs != null)
                {
                    _cst_ibs = Convert.ToString(_ibscbs.CST);
                    _class   = Convert.ToString(_ibscbs.cClassTrib);
                    gIBSCBS _grp = _ibscbs.gIBSCBS;
                    if (_grp != null)
                    {
                        _bc     = SafeDec(_grp.vBC);
                        _vl_ibs = SafeDec(_grp.vIBS);
                        if (_grp.gIBSUF != null)
                        {
                            _p_uf  = SafeDec(_grp.gIBSUF.pIBSUF);
                            _vl_uf = SafeDec(_grp.gIBSUF.vIBSUF);
                            if (_grp.gIBSUF.gRed != null)
                            {
                                // The IBS reduction columns are filled only from the gIBSUF
                                // reduction group. No municipal reduction is read.
                                _p_red_uf = SafeDec(_grp.gIBSUF.gRed.pRedAliq);
                                _p_eff_uf = SafeDec(_grp.gIBSUF.gRed.pAliqEfet);
                            }
                        }
                        if (_grp.gIBSMun != null)
                        {
                            _p_mun  = SafeDec(_grp.gIBSMun.pIBSMun);
                            _vl_mun = SafeDec(_grp.gIBSMun.vIBSMun);
                        }
                        if (_grp.gCBS != null)
                        {
                            _p_cbs  = SafeDec(_grp.gCBS.pCBS);
                            _vl_cbs = SafeDec(_grp.gCBS.vCBS);
                            if (_grp.gCBS.gRed != null)
                            {
                                _p_red_cbs = SafeDec(_grp.gCBS.gRed.pRedAliq);
                                _p_eff_cbs = SafeDec(_grp.gCBS.gRed.pAliqEfet);
                            }
                        }
                    }
                }

                BaseModel.ExecutaQuery("insert into " + nomeTabelaTemporariaRTC
                    + " values (" + _codProduto
                    + ", '" + EscaparSql(_um) + "', " + _item + ", " + clsGeralProcXml.gVgPt(_quant.ToString()) + ", '" + EscaparSql(_gtin) + "', '" + EscaparSql(_cest) + "', '" + EscaparSql(_ncm) + "'"
                    + ", " + clsGeralProcXml.gVgPt(_v_item_rtc.ToString()) + ", '" + EscaparSql(_cfop) + "', '" + EscaparSql(_cst_ibs) + "', '" + EscaparSql(_class) + "'"
                    + ", " + clsGeralProcXml.gVgPt(_p_red_uf.ToString()) + ", " + clsGeralProcXml.gVgPt(_p_eff_uf.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_p_red_cbs.ToString()) + ", " + clsGeralProcXml.gVgPt(_p_eff_cbs.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_v_item.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_bc.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_p_uf.ToString()) + ", " + clsGeralProcXml.gVgPt(_vl_uf.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_p_mun.ToString()) + ", " + clsGeralProcXml.gVgPt(_vl_mun.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_vl_ibs.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_p_cbs.ToString()) + ", " + clsGeralProcXml.gVgPt(_vl_cbs.ToString())
                    + ", " + clsGeralProcXml.gVgPt(_vl_frete.ToString()) + ", " + clsGeralProcXml.gVgPt(_vl_out.ToString()) + ")");
            }
            return true;
        }

        /// <summary>
        /// Returns 0 for null or for text that decimal.TryParse rejects, so missing or malformed
        /// XML values never throw.
        /// </summary>
        private static decimal SafeDec(object v)
        {
            if (v == null) return 0m;
            decimal r;
            if (!decimal.TryParse(Convert.ToString(v), out r)) return 0m;
            return r;
        }

        /// <summary>
        /// Accepts only ASCII 0-9. Null or empty gives false, and "24a3" gives false.
        /// </summary>
        private static bool SomenteDigitos(string valor)
        {
            if (string.IsNullOrEmpty(valor)) return false;
            foreach (char c in valor)
                if (c < '0' || c > '9') return false;
            return true;
        }

        /// <summary>
        /// Doubles backslashes and single quotes. For example, O'Brien becomes O''Brien and a\b
        /// becomes a\\b. Null gives an empty string.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            if (valor == null) return "";
            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Replaces this document's RTC log rows with the rows staged by CarregarDadosFiscaisRTC,
        /// then drops that scratch table. Always returns true.
        /// </summary>
        public bool GravarLogRTC(DadosVenda _dados, CFeProc _objCFe)
        {
            string _dEmi = Convert.ToString(_objCFe.CFe.infCFe.ide.dEmi);
            string _data = string.Format("{0:yyyy-MM-dd}", Convert.ToDateTime(_dEmi.Substring(0, 4) + "-" + _dEmi.Substring(4, 2) + "-" + _dEmi.Substring(6, 2)));
            long _nCFe;
            // A non-numeric nCFe leaves _nCFe at 0 instead of throwing.
            long.TryParse(Convert.ToString(_objCFe.CFe.infCFe.ide.nCFe), out _nCFe);
            // The delete keys on caixa, num_nfce, date and serie, so re-running for the same
            // document does not duplicate rows.
            BaseModel.ExecutaQuery("delete from " + _dados.NomeTabelaLogRTC + " where caixa = '" + _dados.Caixa.ToString("000") + "' and num_nfce = " + _nCFe + " and dt_doc = '" + _data + "' and serie = '" + _dados.Serie + "'");
            BaseModel.ExecutaQuery("replace into " + _dados.NomeTabelaLogRTC + " (caixa, num_nfce, rv, dt_doc, serie, es1_cod, um, item, quant, gtin, cest, ncm, v_item, cfop, cst_IBSCBS, cClassiTrib, aliq_red_ibs, aliq_efetiva_ibs, aliq_red_cbs, aliq_efetiva_cbs, vl_prod, bc_IBSCBS, aliq_IBSUF, vl_IBSUF, aliq_IBSMun, vl_IBSMun, vl_IBS, Aliq_CBS, vl_CBS, vl_frete, vl_outras) select '" + _dados.Caixa.ToString("000") + "' as caixa, " + _nCFe + " as num_nfce, '" + _dados.NumeroRV.ToString("000000") + "' as rv, '" + _data + "' as dt_doc, " + _dados.Serie + " as serie, es1_cod, um, item, quant, gtin, cest, ncm, v_item, cfop, cst_IBSCBS, cClassiTrib, aliq_red_ibs, aliq_efetiva_ibs, aliq_red_cbs, aliq_efetiva_cbs, vl_prod, bc_IBSCBS, aliq_IBSUF, vl_IBSUF, aliq_IBSMun, vl_IBSMun, vl_IBS, Aliq_CBS, vl_CBS, vl_frete, vl_outras from " + nomeTabelaTemporariaRTC);
            if (!string.IsNullOrEmpty(nomeTabelaTemporariaRTC)) BaseModel.ExecutaQuery("drop table if exists " + nomeTabelaTemporariaRTC);
            return true;
        }

        /// <summary>
        /// Maps an item to an internal es1_cod through es1a barcode lookups, falling back to the
        /// numeric cProd. A non-numeric cProd makes Convert.ToInt64 throw.
        /// </summary>
        private double RetornarCodProduto(CFeProc _objCFe, det detalhe)
        {
            string _sqlIn = "";

            double _codProduto = Convert.ToInt64(detalhe.prod.cProd);
            double _codProdutoTmp = 0;

            // The first character and last two characters of versao pick the branch. For example,
            // "0.07" gives 0 and 7, so it takes the first branch, while "0.08" takes the second.
            if (!string.IsNullOrEmpty(_objCFe.CFe.infCFe.versao) && (Convert.ToInt32(Util.Left(_objCFe.CFe.infCFe.versao, 1))) == 0 && (Convert.ToInt32(Util.Right(_objCFe.CFe.infCFe.versao, 2))) <= 7)
            {
                //produtos
                if (string.IsNullOrEmpty(detalhe.prod.cEAN) || detalhe.prod.cEAN.Equals("SEM GTIN"))
                {
                    // Without a GTIN, cProd is tried as a barcode first, then zero-padded to 13
                    // digits (123 becomes "0000000000123").
                    _sqlIn = DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(detalhe.prod.cProd) + "'", "es1_cod");
                    if (string.IsNullOrEmpty(_sqlIn))
                        _sqlIn = DBHelper.LerNome("es1a", "es1_codbarra = '" + _codProduto.ToString("0000000000000") + "'", "es1_cod");
                    if (!string.IsNullOrEmpty(_sqlIn))
                        _codProduto = Convert.ToInt64(_sqlIn);
                }
                else
                {
                    bool isConvertido = false;
                    if (!string.IsNullOrEmpty(detalhe.prod.cEAN))
                        isConvertido = double.TryParse(DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(detalhe.prod.cEAN) + "'", "es1_cod"), out _codProduto);
                    if (!isConvertido || _codProduto == 0)
                        isConvertido = double.TryParse(DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(Util.Right(detalhe.prod.cEAN, 13)) + "'", "es1_cod"), out _codProduto);
                    if (!isConvertido || _codProduto == 0)
                        double.TryParse(DBHelper.LerNome("es1a", "abs(es1_codbarra) = '" + Convert.ToInt64(detalhe.prod.cEAN).ToString() + "'", "es1_cod"), out _codProduto);
                    if (_codProduto == 0)
                        _codProduto = Convert.ToInt64(detalhe.prod.cProd);
                }
            }
            else
            {
                //servicos
                if (detalhe.prod.cEAN != null && (!string.IsNullOrEmpty(detalhe.prod.cEAN) && !detalhe.prod.cEAN.Equals("SEM GTIN")))
                {
                    _codProdutoTmp = Convert.ToDouble(DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(detalhe.prod.cEAN) + "'", "es1_cod", "N"));
                    // In this branch the cProd-based starting value is kept unless a lookup
                    // returns a positive code.
                    if (_codProdutoTmp == 0)
                    {
                        double.TryParse(DBHelper.LerNome("es1a", "abs(es1_codbarra) = '" + Convert.ToInt64(detalhe.prod.cEAN).ToString() + "'", "es1_cod"), out _codProdutoTmp);
                    }
                }
                else
                {
                    _codProdutoTmp = Convert.ToDouble(DBHelper.LerNome("es1a", "es1_codbarra = '" + EscaparSql(detalhe.prod.cProd) + "'", "es1_cod", "N"));

                    if (_codProdutoTmp == 0)
                    {
                        double.TryParse(DBHelper.LerNome("es1a", "es1_cod = " + Convert.ToInt64(detalhe.prod.cProd).ToString(), "es1_cod"), out _codProdutoTmp);
                    }
                }

                if (_codProdutoTmp > 0)
                {
                    _codProduto = _codProdutoTmp;
                }
            }

            return _codProduto;
        }

        /// <summary>
        /// Fills DadosProd from three ICMS groups in turn. Each sits in its own try with an empty
        /// catch, so a missing group or a null CST is ignored. A later group overwrites an earlier
        /// one: ICMS40 replaces ICMS00, and ICMSSN102 replaces both.
        /// </summary>
        public static void RetDadosProd(ICMS grpICMS, ref clsDadosProd DadosProd)
        {
            // **** NORMAL ****
            try
            {
                if (grpICMS.ICMS00.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS00.CST;
                    // This writes a default origin back into the XML object. A two-digit CST is
                    // then prefixed with the origin, so CST "00" with no origin becomes "000".
                    if (string.IsNullOrEmpty(grpICMS.ICMS00.Orig))
                        grpICMS.ICMS00.Orig = "0";
                    if (DadosProd.sCST.Length == 2)
                        DadosProd.sCST = grpICMS.ICMS00.Orig + DadosProd.sCST;
                    DadosProd.pICMS = Convert.ToDouble(grpICMS.ICMS00.pICMS);
                    DadosProd.vICMS = Convert.ToDouble(grpICMS.ICMS00.vICMS);
                }
            }
            catch
            { }
            try
            {
                if (grpICMS.ICMS40.CST != "")
                {
                    DadosProd.sCST = grpICMS.ICMS40.CST;
                    if (string.IsNullOrEmpty(grpICMS.ICMS40.Orig))
                        grpICMS.ICMS40.Orig = "0";
                    if (DadosProd.sCST.Length == 2)
                    {
                        DadosProd.sCST = grpICMS.ICMS40.Orig + DadosProd.sCST;
                    }
                    // The exempt-style group zeroes every ICMS and FCP value, including any set by
                    // ICMS00 above.
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch { }

            // **** SIMPLES ****
            try
            {
                if (grpICMS.ICMSSN102.CSOSN != "")
                {
                    // The CSOSN is stored as the CST without any origin prefix, and all ICMS and
                    // FCP values are zeroed.
                    DadosProd.sCST = grpICMS.ICMSSN102.CSOSN;
                    DadosProd.bc_icms = 0;
                    DadosProd.pICMS = 0;
                    DadosProd.vICMS = 0;
                    DadosProd.vFCP = 0;
                    DadosProd.pFCP = 0;
                }
            }
            catch { }
        }
    }
}
