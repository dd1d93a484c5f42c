/*
 * Builds the SQL text behind the NFC-e maintenance screens for one store and month, and fills a
 * work table with NFC-e versus RV divergences. ProcessaDivergenciaNfceRv checks that four log
 * tables exist, writes divergence rows with status_arq 11 and codes 8001 to 8006 into a work
 * table, and returns that table's name. The summary query (RetornaConsultaGrid) and the
 * six-argument detail query (RetornaConsultaProcessamentos) take that name as an optional
 * argument. When the table exists, they append its rows to the pending, rejected and contingency
 * rows read from the monthly wslinear table. Every builder catches its own exceptions, logs them
 * through Util.CriarLog and returns an empty string instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using EvneNex;
using EvneNex.Model;

namespace CydeRo.Model
{
    public class clsAvisoManutencoesNFCe
    {
        public static dynamic objValidaNCM_Cest { get; set; } = null;
        public static dynamic objPainelAnaliseCFe { get; set; } = null;


        /// <summary>
        /// ShowDialog blocks the caller until the window is closed.
        /// </summary>
        /// <summary>Tipos de ocorrência (status_arq; 11 = divergência NFC-e x RV).</summary>
        public enum enPendentesRejeitadosNFCe
        {
            /// <summary>
            /// These values match the status_arq codes used in the queries below: 3, 5 and 9 are
            /// filtered in the wslinear table, and 11 is stamped on every row
            /// ProcessaDivergenciaNfceRv writes.
            /// </summary>
            pendente = 3,
            rejeitado = 5,
            contingencia = 9,
            ivergNfceRv = 11
        }

        /// <summary>
        /// Opens the AvisoManutencoesNFCe window modally; nothing is read back from it afterwards.
        /// </summary>
        public static void ExibirAvisoManutencaoNFCe()
        {
            AvisoManutencoesNFCe _janela = new AvisoManutencoesNFCe();
            _janela.ShowDialog();
        }

        /// <summary>
        /// Returns a summary query with one row per status and return code, giving a description, a
        /// count and a label. The processing table name puts month before year: mes 3 gives
        /// "wslinear03", then the part from Util.Right(ano, 2), then "_arqs".
        /// </summary>
        public static string RetornaConsultaGrid(int empresa, string ano, int mes, string tabDivCfeRv)
        {

            try
            {
                string sTabela = "wslinear" + mes.ToString("00") + Util.Right(ano.ToString(), 2) + "_arqs";
                string sQuery = "select x.descricao, x.qtde, x.codigo, x.codtipo, x.tipo from ";
                // The description prefers the humanized error text and falls back to wsxmotivo; a
                // null wscstat is reported as code 0.
                sQuery += "(select coalesce(err.err_descricao_view, me.wsxmotivo) as descricao, count(*) as qtde, coalesce(me.wscstat , 0) as codigo, me.status_arq as codtipo";
                // The CASE has no ELSE, but the WHERE below admits only statuses 3, 5 and 9, so
                // every row gets one of the three labels.
                sQuery += ", case when me.status_arq = 3 then 'Pendentes' when me.status_arq = 5 then 'Rejeitados' when me.status_arq = 9 then 'Contigências' end as tipo";
                sQuery += " from " + sTabela + " me ";
                // A left join keeps processing rows whose return code has no humanized entry, so
                // they are still counted; err_tipo = 2 restricts which error catalogue entries
                // match.
                sQuery += "left join erros_humanizados err on err.err_tipo = 2 and err.err_codigo = me.wscstat";
                sQuery += string.Format(" where me.nfedevol = 0 and me.status_arq in (3,5,9)  and loja =  {0}", empresa);
                sQuery += " group by me.wscstat, me.status_arq ";

                //TRATA DIVERGENCIAS NFCe X RV

                if (!string.IsNullOrEmpty(tabDivCfeRv) && BaseModel.TabelaExiste(tabDivCfeRv))
                {
                    // Divergence counts are appended only when a table name was given and the
                    // table exists; otherwise the grid shows processing rows alone. The columns
                    // are listed in the same order as the first select so UNION ALL lines them up.
                    sQuery += " union all ";
                    sQuery += " select tab.wsxmotivo as descricao, count(*) as qtde, coalesce(tab.wscstat , 0) as codigo, tab.status_arq as codtipo, 'Diverg. NFCe x RV' tipo ";
                    sQuery += " from " + tabDivCfeRv + " tab where tab.status_arq = 11 group by tab.wscstat ";
                }

                // The outer query regroups by status and code, and orders by the label text first,
                // then by the code.
                sQuery += ") as x group by x.codtipo, x.codigo order by x.tipo, x.codigo ";
                return sQuery;
            }
            catch (Exception ex)
            {
                // Any exception is logged and an empty string returned, so the caller must treat
                // "" as failure.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "RetornaConsultaGrid");
                return "";

            }
        }


        /// <summary>
        /// Rebuilds the divergence work table for one store and month, running seven REPLACE INTO
        /// passes in order. It returns the table name, or "" when a log table is missing or any
        /// step throws.
        /// </summary>
        public static string ProcessaDivergenciaNfceRv(int empresa, string ano, int mes, string caption)
        {

            try
            {
                string sTabTemp = Util.TabelaTemporaria("tabDivergNfceRv");
                // The sale log name puts month before year, while the cfe log name puts year
                // before month. For empresa 7 and mes 3, the sale log is "log007venda03" followed
                // by the year part, and the cfe log is "log007cfe", then the year part, then "03".
                string sTabLogOperCaixa = "log" + empresa.ToString("000") + "venda" + "" + mes.ToString("00") + Util.Right(ano.ToString(), 2);
                string sTabLogCfe = "log" + empresa.ToString("000") + "cfe" + Util.Right(ano.ToString(), 2) + "" + mes.ToString("00");

                // Each missing table stops the process with an information box and an empty
                // return; the callers' IsNullOrEmpty checks then leave divergence rows out.
                if (!BaseModel.TabelaExiste(sTabLogOperCaixa))
                {
                    MessageBox.Show("Tabela " + sTabLogOperCaixa + " não localizada! Não será possível identificar possíveis divergências entre NFCe X RV.",
                        caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return "";
                }

                if (!BaseModel.TabelaExiste(sTabLogCfe))
                {
                    MessageBox.Show("Tabela " + sTabLogCfe + " não localizada! Não será possível identificar possíveis divergências entre NFCe X RV.",
                        caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return "";
                }

                if (!BaseModel.TabelaExiste(sTabLogCfe + "pis"))
                {
                    MessageBox.Show("Tabela " + sTabLogCfe + "pis não localizada! Não será possível identificar possíveis divergências entre NFCe X RV.",
                        caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return "";
                }

                if (!BaseModel.TabelaExiste(sTabLogCfe + "trib"))
                {
                    MessageBox.Show("Tabela " + sTabLogCfe + "trib não localizada! Não será possível identificar possíveis divergências entre NFCe X RV.",
                        caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return "";
                }
                

                // The table is created only if absent, so rows from an earlier run stay unless a
                // later pass replaces them. The primary key (wscstat, num_nfce, rv, data, caixa,
                // serie) lets REPLACE INTO overwrite a row with the same key instead of adding a
                // duplicate.
                string sSQLTabTemp = "create table if not exists " + sTabTemp + " (";
                sSQLTabTemp += "status_arq int(2) not null default 0,";
                sSQLTabTemp += "num_nfce int(10) not null default 0,";
                sSQLTabTemp += "rv int(10) not null default 0,";
                sSQLTabTemp += "data date,";
                sSQLTabTemp += "caixa int(4) not null default 0,";
                sSQLTabTemp += "serie int(3) not null default 0,";
                sSQLTabTemp += "vlrnfce decimal(16,3) not null default 0,";
                sSQLTabTemp += "wscstat int(3) not null default 0,";
                sSQLTabTemp += "wsxmotivo varchar(300) not null default '',";
                sSQLTabTemp += "chaveNFe varchar(50) not null default '',";
                sSQLTabTemp += "primary key (wscstat, num_nfce, rv, data, caixa, serie) )";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //TOTAIS DE ITENS DIVERGENTES NFCE X TOTAL CFE
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chaveNFe) ";
                // Code 8001 compares each document's vl_cfe with the sum of vl_opr from its trib
                // rows, matched on caixa, num_cfe, serie and dt_doc, for cod_sit '00' and
                // nfe_devol 0. A document with no trib rows gets a NULL sum, so the comparison
                // yields NULL, IF returns 0 and it is not flagged.
                sSQLTabTemp += "select 11 as status_arq, z.num_cfe, z.rv, z.dt_doc as data, z.caixa, z.serie, z.vl_cfe as vlrnfce,  ";
                sSQLTabTemp += "8001 as wscstat, 'Total nfce x total itens nfce divergente' as wsxmotivo, z.chv_cfe ";
                sSQLTabTemp += "from ( ";
                sSQLTabTemp += "select lc.caixa, lc.dt_doc, lc.num_cfe, lc.serie, lc.rv, lc.vl_cfe, if(lc.vl_cfe <> sum(lct.vl_opr),1,0) as diverg, lc.chv_cfe ";
                sSQLTabTemp += "from " + sTabLogCfe + " lc ";
                sSQLTabTemp += "left join " + sTabLogCfe + "trib lct ";
                sSQLTabTemp += "on lct.caixa = lc.caixa and lct.num_cfe = lc.num_cfe and lct.serie = lc.serie and lct.dt_doc = lc.dt_doc ";
                sSQLTabTemp += "where lc.nfe_devol = 0 and lc.cod_sit in ('00') group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc ) z where z.diverg = 1";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //TOTAIS DE PIS DIVERGENTES NFCE X TOTAL CFE
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chavenfe) ";
                // Same test against the pis table, with the same code 8001 and the same text. A
                // document failing both checks produces the same key twice, so the second REPLACE
                // leaves a single row.
                sSQLTabTemp += "select 11 as status_arq, z.num_cfe, z.rv, z.dt_doc as data, z.caixa, z.serie, z.vl_cfe as vlrnfce,  ";
                sSQLTabTemp += "8001 as wscstat, 'Total nfce x total itens nfce divergente' as wsxmotivo, z.chv_cfe ";
                sSQLTabTemp += "from ( ";
                sSQLTabTemp += "select lc.caixa, lc.dt_doc, lc.num_cfe, lc.serie, lc.rv, lc.vl_cfe, if(lc.vl_cfe <> sum(lcp.vl_opr),1,0) as diverg, lc.chv_cfe ";
                sSQLTabTemp += "from " + sTabLogCfe + " lc ";
                sSQLTabTemp += "left join " + sTabLogCfe + "pis lcp ";
                sSQLTabTemp += "on lcp.caixa = lc.caixa and lcp.num_cfe = lc.num_cfe and lcp.serie = lc.serie and lcp.dt_doc = lc.dt_doc ";
                sSQLTabTemp += "where lc.nfe_devol = 0 and lc.cod_sit in ('00') group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc ) z where z.diverg = 1";

                BaseModel.ExecutaQuery(sSQLTabTemp);
                //TOTAIS DE ITENS DIVERGENTES CFE x RV
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chavenfe) ";
                // Code 8002 compares vl_cfe with the sum of total minus desconto from sale rows of
                // tipo 1 with the same caixa, date and cupom = rv. This pass also includes cod_sit
                // '09'. The comparison is exact, with no rounding tolerance.
                sSQLTabTemp += "select 11 as status_arq, z.num_cfe, z.rv, z.dt_doc as data, z.caixa, z.serie, z.vl_cfe as vlrnfce,  ";
                sSQLTabTemp += "8002 as wscstat, 'Total nfce x total rv divergente' as wsxmotivo, z.chv_cfe ";
                sSQLTabTemp += "from ( ";
                sSQLTabTemp += "select lc.caixa, lc.dt_doc, lc.num_cfe, lc.rv, lc.serie, lc.vl_cfe, if (lc.vl_cfe <> sum(lv.total - lv.desconto),1,0) as diverg, lc.chv_cfe ";
                sSQLTabTemp += "from " + sTabLogCfe + " lc ";
                sSQLTabTemp += "left join " + sTabLogOperCaixa + " lv ";
                sSQLTabTemp += "on lv.caixa = lc.caixa and lv.data = lc.dt_doc and lv.cupom = lc.rv ";
                sSQLTabTemp += "and lv.tipo = 1 ";
                sSQLTabTemp += "where lc.nfe_devol = 0 and lc.cod_sit in ('00', '09') group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc ) z ";
                sSQLTabTemp += "where  z.diverg = 1";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //TOTAIS DE ITENS DIVERGENTES NFCE CANCELADAS x RV
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chavenfe) ";
                // Code 8003 flags documents with cod_sit '02' whose RV still has sale rows and has
                // no logcancel row of tipo 6 for that caixa, date, cupom and empresa.
                sSQLTabTemp += "select 11 as status_arq, lc.num_cfe, lc.rv, lc.dt_doc as data, lc.caixa, lc.serie, lc.vl_cfe as vlrnfce, ";
                sSQLTabTemp += "8003 as wscstat, 'Nfce cancelada com rv efetivo' as wsxmotivo, lc.chv_cfe from " + sTabLogCfe + " lc ";
                sSQLTabTemp += "where lc.cod_sit = '02' ";
                sSQLTabTemp += string.Format(" and not exists (select 1 from logcancel canc where lc.caixa = canc.caixa and lc.dt_doc = canc.data and lc.rv = canc.cupom and canc.tipo = 6 and empresa = {0}) ", empresa);
                sSQLTabTemp += "and exists (select 1 from " + sTabLogOperCaixa + " vend where lc.caixa = vend.caixa and lc.dt_doc = vend.data and lc.rv = vend.cupom)";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //NOTA E ITENS DIVERGENTES
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chavenfe) ";
                // Code 8004 compares the header vl_icms with the sum of item vl_icms, with a
                // tolerance of 0.01 either way. For example, 10.00 against 9.98 differs by 0.02
                // and is flagged, while 10.00 against 9.995 is not. This pass has no cod_sit
                // filter.
                sSQLTabTemp += "select 11 as status_arq, z.num_cfe, z.rv, z.dt_doc as data, z.caixa, z.serie, z.vl_cfe as vlrnfce,  ";
                sSQLTabTemp += "8004 as wscstat, 'Divergência entre total do icms x total icms dos itens' as wsxmotivo, z.chv_cfe ";
                sSQLTabTemp += "from ";
                sSQLTabTemp += "(select lc.caixa, lc.dt_doc, lc.num_cfe, lc.rv, lc.serie, lc.vl_cfe, lc.vl_icms as vl_icms1, sum(lct.vl_icms) as vl_icms2, lc.chv_cfe ";
                sSQLTabTemp += "from " + sTabLogCfe + " lc ";
                sSQLTabTemp += "left join " + sTabLogCfe + "trib lct ";
                sSQLTabTemp += "on lct.caixa = lc.caixa and lct.num_cfe = lc.num_cfe and lct.serie = lc.serie and lct.dt_doc = lc.dt_doc ";
                sSQLTabTemp += "where lc.nfe_devol = 0 ";
                sSQLTabTemp += "group by lc.caixa, lc.num_cfe, lc.serie, lc.dt_doc ";
                sSQLTabTemp += "having vl_icms1 - vl_icms2 > 0.01 or vl_icms2 - vl_icms1 > 0.01) z ";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //NFCe SEM RV
                sSQLTabTemp = "replace into " + sTabTemp + " (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo, chavenfe) ";
                // Code 8005 lists cod_sit '00' documents with no sale row for their caixa, date
                // and rv; the GROUP BY yields one row per caixa, date and rv.
                sSQLTabTemp += "select 11 as status_arq, lc.num_cfe, lc.rv, lc.dt_doc as data, lc.caixa, lc.serie, lc.vl_cfe as vlrnfce, ";
                sSQLTabTemp += "8005 as wscstat, 'Nfce sem rv relacionado' as wsxmotivo, lc.chv_cfe from " + sTabLogCfe + " lc ";
                sSQLTabTemp += $"left join { sTabLogOperCaixa } lv ON lc.caixa = lv.caixa AND lc.dt_doc = lv.data AND lc.rv = lv.cupom WHERE lv.cupom IS NULL AND lc.cod_sit = '00' GROUP BY lc.caixa, lc.dt_doc, lc.rv";

                BaseModel.ExecutaQuery(sSQLTabTemp);

                //RV SEM NFCe
                sSQLTabTemp = $"replace into { sTabTemp } (status_arq, num_nfce, rv, data, caixa, serie, vlrnfce, wscstat, wsxmotivo) ";
                // Code 8006 starts from the sales side through a right join and keeps tipo 1 sales
                // with no matching document. num_nfce and serie are written as 0, the value is the
                // sum of total minus desconto, and chaveNFe is not listed, so it takes the column
                // default.
                sSQLTabTemp += $"select 11 as status_arq, 0 as num_cfe, lv.cupom as rv, lv.data, lv.caixa, 0 as serie, sum(lv.total-lv.desconto) as vlrnfce, ";
                sSQLTabTemp += $"8006 as wscstat, 'Rv sem nfce relacionada' as wsxmotivo from { sTabLogCfe } lc right join { sTabLogOperCaixa } lv ON ";
                sSQLTabTemp += $"lc.caixa = lv.caixa AND lc.dt_doc = lv.data ";
                sSQLTabTemp += $"AND lc.rv = lv.cupom WHERE lc.rv IS NULL AND lv.tipo = 1 GROUP BY lv.caixa, lv.data, lv.cupom";

                BaseModel.ExecutaQuery(sSQLTabTemp);

               
                // The work table is not dropped here, because the query builders above and below
                // read it later by this name.
                return sTabTemp;




            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "ProcessaDivergenciaNfceRv");
                return "";
            }
        }


        /// <summary>
        /// Detail query; tipoOcorrencia picks the source. A value of 11 reads only divergence rows,
        /// 3, 5 or 9 read that status from the processing table, and any other value reads all
        /// three statuses plus divergence rows when available.
        /// </summary>
        public static string RetornaConsultaProcessamentos(int empresa, string ano, int mes, int tipoOcorrencia, int codigoOcorrencia, string tabDivCfeRv)
        {

            try
            {
                // Set only in the switch's default branch; it decides whether divergence rows are
                // appended to the processing rows.
                bool bAddDivergenciaNfcevsRv = false;
                //TABELAS VENDABX E CFEMES
                string sTabLogOperCaixa = "log" + empresa.ToString("000") + "venda" + "" + mes.ToString("00") + Util.Right(ano.ToString(), 2);
                string sTabLogCfe = "log" + empresa.ToString("000") + "cfe" + Util.Right(ano.ToString(), 2) + "" + mes.ToString("00");

                // Each total is a correlated subquery on the outer row x; when its source table is
                // missing, the literal 0 is used so the outer select keeps the same columns.
                string sqlTotalRv = !BaseModel.TabelaExiste(sTabLogOperCaixa) ? "0" :
                    "(select coalesce(sum(round(total - desconto,2)),0) from " + sTabLogOperCaixa + " log where log.cupom = x.rv and log.caixa = x.caixa and log.data = x.data and log.tipo = 1)";

                string sqlTotalItensNfce = !BaseModel.TabelaExiste(sTabLogCfe + "trib") ? "0" :
                    "(select coalesce(sum(vl_opr),0) from " + sTabLogCfe + "trib lct where lct.num_cfe = x.num_nfce and lct.caixa = x.caixa and lct.dt_doc = x.data and lct.serie = x.serie )";

                // Sums vl_icms from the cfe header rows of the same document and is exposed as
                // totalIcms; the next expression sums the item-level vl_icms for comparison.
                string sqlTotalIpiNfce = !BaseModel.TabelaExiste(sTabLogCfe) ? "0" :
                   "(select coalesce(sum(vl_icms),0) from " + sTabLogCfe + " lc where lc.num_cfe = x.num_nfce and lc.caixa = x.caixa and lc.dt_doc = x.data and lc.serie = x.serie )";

                string sqlTotalIpiNfceItens = !BaseModel.TabelaExiste(sTabLogCfe + "trib") ? "0" :
                    "(select coalesce(sum(vl_icms),0) from " + sTabLogCfe + "trib lct2 where lct2.num_cfe = x.num_nfce and lct2.caixa = x.caixa and lct2.dt_doc = x.data and lct2.serie = x.serie )";

                // The store number is written as a constant loja column. Both inner sources must
                // supply the thirteen columns in this order, including tipo_arq and id.
                string sql = string.Format("select x.status_arq, x.num_nfce, x.rv, x.data, x.caixa, x.serie, x.vlrnfce, x.wscstat, x.wsxmotivo, x.chaveNFe, {0} as loja, x.tipo_arq, x.id ", empresa) +
                    ", " + sqlTotalRv + " as totalRv, " + sqlTotalItensNfce + " as totalItensNfce, " + sqlTotalIpiNfce + " as totalIcms, " + sqlTotalIpiNfceItens + " as totalIcmsItens from (";

                if (tipoOcorrencia != 11)
                {

                    //TABELA DE PROCESSAMENTOS
                    string sTabela = "wslinear" + mes.ToString("00") + Util.Right(ano.ToString(), 2) + "_arqs";

                    sql += " select ws.status_arq, ws.num_nfce, ws.rv, ws.data, ws.caixa, ws.serie, ws.vlrnfce, ws.wscstat, ws.wsxmotivo, ws.chaveNFe, ws.tipo_arq, ws.id ";
                    sql += string.Format(" from {0} ws where ws.nfedevol = 0 and ws.loja =  {1}", sTabela, empresa);

                    switch (tipoOcorrencia)
                    {
                        case 9:
                            sql += " and ws.status_arq = 9";
                            break;
                        case 5:
                            sql += " and ws.status_arq = 5";
                            break;
                        case 3:
                            sql += " and ws.status_arq = 3";
                            break;
                        // Any tipoOcorrencia other than 3, 5, 9 or 11 takes this branch.
                        default:
                            sql += " and ws.status_arq in (3,5,9)";
                            bAddDivergenciaNfcevsRv = true;
                            break;
                    }

                    // A codigoOcorrencia of -1 or lower means no filter on the return code; the
                    // same value is passed on to the divergence select.
                    if (codigoOcorrencia > -1) sql += string.Format(" and ws.wscstat = {0}", codigoOcorrencia);


                    //DIVERGENCIAS NFCE RV;
                    if (bAddDivergenciaNfcevsRv && !string.IsNullOrEmpty(tabDivCfeRv) && BaseModel.TabelaExiste(tabDivCfeRv))
                    {
                        sql += " union all ";
                        sql += RetornaDetalheDivergenciaCfeRv(tabDivCfeRv, false, codigoOcorrencia);
                    }
                }
                else
                {
                    //DIVERGENCIAS NFCE RV;
                    if (!string.IsNullOrEmpty(tabDivCfeRv) && BaseModel.TabelaExiste(tabDivCfeRv))
                    {
                        // Here the divergence select is the only inner source, so it is built with
                        // its own ORDER BY.
                        sql += RetornaDetalheDivergenciaCfeRv(tabDivCfeRv, true, codigoOcorrencia);
                    }
                }

                // Grouping collapses inner rows with the same status, number, RV, date, cash
                // register, series and code; the final order is by date, cash register, status and
                // number.
                sql += ") as x group by x.status_arq, x.num_nfce, x.rv, x.data, x.caixa, x.serie, x.wscstat order by x.data, x.caixa, x.status_arq, x.num_nfce ";
                return sql;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "RetornaConsultaProcessamentos");
                return "";
            }
        }

        /// <summary>
        /// Returns a select over the divergence table shaped like the processing rows, with 0 for
        /// tipo_arq and id. orderna appends an ORDER BY and is passed as true only from the
        /// tipoOcorrencia 11 branch.
        /// </summary>
        private static string RetornaDetalheDivergenciaCfeRv(string tabDivCfeRv, bool orderna, int codigoOcorrencia)
        {
            try
            {
                string strdiverg = "select diverg.status_arq, diverg.num_nfce, diverg.rv, diverg.data, diverg.caixa, diverg.serie, diverg.vlrnfce, ";
                strdiverg += " diverg.wscstat, diverg.wsxmotivo, diverg.chaveNFe, 0 as tipo_arq, 0 as id ";
                strdiverg += " from " + tabDivCfeRv + " diverg where diverg.status_arq = 11 ";
                if (codigoOcorrencia > -1) strdiverg += string.Format(" and diverg.wscstat = {0}", codigoOcorrencia);
                if (orderna) strdiverg += " order by diverg.data, diverg.caixa, diverg.status_arq, diverg.num_nfce";
                return strdiverg;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "RetornaDetalheDivergenciaCfeRv");
                return "";
            }
        }

        /// <summary>
        /// Overload that reads only the processing table, with its full column set and no
        /// divergence rows. '1'='1' gives a constant true statuslogcfe column, and rows are ordered
        /// by data, caixa and num_nfce.
        /// </summary>
        public static string RetornaConsultaProcessamentos(int empresa, string ano, int mes, int tipoOcorrencia, int codigoOcorrencia)
        {

            try
            {
                string sTabela = "wslinear" + mes.ToString("00") + Util.Right(ano.ToString(), 2) + "_arqs";

                string sql = string.Format("select {0} from {1} ws where ws.nfedevol = 0 and ws.loja =  {2}", "'1'='1' as statuslogcfe, ws.id, " +
                    "ws.data, ws.datamov, ws.hora, ws.caixa, ws.rv, ws.num_nfce, ws.serie, ws.loja, ws.cpfcnpj, ws.vlrNFCe, ws.tipo_arq, " +
                    "ws.status_arq, ws.chaveNFe, ws.WsCStat, ws.WsxMotivo, ws.idGED, ws.check_rx, ws.QtdRej, ws.wsnprot_trans, ws.wsnprot_canc, " +
                    " ws.nfedevol, ws.statusged, ws.cod_mod ", sTabela, empresa);

                // Statuses 3, 5 and 9 share one branch that writes the value itself into the
                // filter; any other value selects all three statuses.
                switch (tipoOcorrencia)
                {
                    case 3:
                    case 5:
                    case 9:
                        sql += string.Format(" and ws.status_arq = {0}", tipoOcorrencia);
                        break;
                    default:
                        sql += " and ws.status_arq in (3,5,9)";
                        break;
                }
                if (codigoOcorrencia > -1) sql += string.Format(" and ws.wscstat = {0}", codigoOcorrencia);
                sql += " order by ws.data, ws.caixa, ws.num_nfce";
                return sql;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "RetornaConsultaProcessamentos");
                return "";
            }
        }

        /// <summary>
        /// Método que posiciona um combobox na posição onde esteja o valor passado por parâmetro
        /// </summary>
        /// <param name="combo"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        public static int Posiciona(ComboBox combo, dynamic value)
        {
            // Starts at -1, which is returned for a null or zero value, for no match, or after an
            // exception, since a found position returns at once.
            int posicao = -1;

            try
            {
                dynamic dynamicValue = value;
                if (dynamicValue == null || dynamicValue == 0)
                    return posicao;

                // Items are cast to ClsItemData; an item of another type throws, which the catch
                // logs before returning -1.
                foreach (ClsItemData itemB in combo.Items)
                {
                    // Both sides are converted to Int64, so a numeric string value can match a
                    // numeric Valor.
                    if (Convert.ToInt64(itemB.Valor) == Convert.ToInt64(value))
                    {
                        // The position comes from the item's display text, so FindStringExact
                        // returns the first entry with that same text; if none is found, the loop
                        // goes on to later items.
                        posicao = combo.FindStringExact(itemB.ToString());
                        if (posicao != -1)
                            return posicao;
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "AvisoManutencoesNFCe", "Posiciona");

            }
            return posicao;
        }

        internal static void ExibirDetalhamento(int codigoOcorrencia, int tipoOcorrencia, int ano, int mes, int filial, string tabDivergNfceRv)
        {
            // Opens the detail window modally with the filters and the divergence table name, so
            // it can rebuild the queries above; here ano is an int.
            frmDetalheManutencao _janela = new frmDetalheManutencao(codigoOcorrencia, tipoOcorrencia, ano, mes, filial, tabDivergNfceRv);
            _janela.ShowDialog();
        }



    }


    /// <summary>
    /// The list is created in the constructor, so a new instance never starts with a null Lista;
    /// the field is public and can still be reassigned.
    /// </summary>
    public class ListadeChaves
    {
        public List<InfoChavesNFCe> Lista;

        public ListadeChaves()
        {
            Lista = new List<InfoChavesNFCe>();
        }

    }


    /// <summary>
    /// Same wrapper pattern as ListadeChaves, for InfoInutNFCe entries.
    /// </summary>
    public class ListadeInut
    {
        public List<InfoInutNFCe> Lista;

        public ListadeInut()
        {
            Lista = new List<InfoInutNFCe>();
        }

    }

    /// <summary>
    /// Plain field holder with no behaviour. It carries a key and a number for the _Pend and _Cont
    /// suffixes, plus filial, cash register, series, NRV, two date strings and a TabelaWSLinear
    /// name.
    /// </summary>
    public class InfoChavesNFCe
    {
        public string ChaveNFe_Pend;
        public string ChaveNFe_Cont;
        public int Filial;
        public int Caixa;
        public int Serie;
        public Int64 Num_NFCe_Pend;
        public Int64 Num_NFCe_Cont;
        public Int64 NRV;
        public string Data_MesAno;
        public string Data_Formatada;
        public string TabelaWSLinear;
    }
}
