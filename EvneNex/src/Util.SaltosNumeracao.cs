/*
 * Finds gaps in the NFC-e numbering of a monthly table and builds SQL filters, XML tag values and
 * the folder and file paths used for log, document and error files. PesquisarSaltosNumeracao
 * drives the gap search. It rebuilds the scratch table cydero_saltos_numeracao_tmp, fills it with
 * gaps for each store, register and series, and then reads them back. It splits each gap into
 * blocks and checks each block against the ranges in cydero_fxinut and the CF-e log tables of the
 * months before and after. ResolverPathLogXML and the ValidaEmpresaXML overloads build dated
 * folders, and the second overload writes its file through CombinarDentroDaPasta so the name
 * cannot leave the target folder. The static FilaLog queue and _syncLog object are single
 * instances shared by every caller of Util.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using EvneNex.DB;
using static EvneNex.DB.DBHelper;
using static EvneNex.Model.clsGeralBM;

namespace EvneNex
{
    public static partial class Util
    {
        static Queue<string> FilaLog = new Queue<string>();
        static readonly object _syncLog = new object();

        /// <summary>
        /// Builds a select on the monthly _arqs table for the row described by _wsRow, with the
        /// row's status, receipt time and the transmission and cancellation protocol columns, and
        /// runs it through ExecutaQueryDT; the value returned is strRetornar. Exceptions are
        /// rethrown unchanged.
        /// </summary>
        public static string RetornarProtocolo(Model.WSStatus _wsStatus, Model.WSRow _wsRow)
        {
            try
            {
                string strRetornar = "";
                string strCritArq = RetornarCriterioWSArqs(_wsRow);
                string strFxInutWhere = RetornarCriterioWSFxInut(_wsRow);

                // Without a criterion for the _arqs table the method returns "" and runs no query.
                if (string.IsNullOrEmpty(strCritArq)) { return strRetornar; }

                string strSQL = "select ws.status_arq, ws.WsdhRecbto, ws.WsNProt_trans, ws.WsNprot_canc";
                // The nProt subselect is added only for an Inutilizacao status and only when
                // RetornarCriterioWSFxInut produced a filter, so the select keeps four columns in
                // every other case.
                if (_wsStatus == Model.WSStatus.Inutilizacao && !string.IsNullOrEmpty(strFxInutWhere))
                {
                    strSQL += ",(select nProt from cydero_fxinut wf ";
                    strSQL += $"{strFxInutWhere}";
                    strSQL += ") as nProt";
                }
                // The table suffix is month then two-digit year of strDataRec; March of '24 reads
                // cydero0324_arqs.
                strSQL += $" from cydero{Convert.ToDateTime(_wsRow.strDataRec).ToString("MM")}{Convert.ToDateTime(_wsRow.strDataRec).ToString("yy")}_arqs ws ";
                strSQL += $"{strCritArq}";

                DataTable dtretorno = Model.BaseModel.ExecutaQueryDT(strSQL);

                return strRetornar;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a where clause that selects cydero_fxinut ranges containing the row's NFC-e
        /// number for its register, series and branch, and optionally its date. It returns "" for a
        /// null row, for any key that is zero or negative, and when an exception occurs.
        /// </summary>
        private static string RetornarCriterioWSFxInut(Model.WSRow _wsRow)
        {
            string wherefilter = "";
            try
            {
                if (_wsRow == null) { return ""; }
                // All four keys must be positive, because each one is written as a bare number
                // into the clause and an unset key would filter on 0.
                if (_wsRow.lNumNFCe <= 0 || _wsRow.nCaixa <= 0 || _wsRow.iSerieNFCe <= 0 || _wsRow.nLojaNFCe <= 0) { return ""; }

                wherefilter += " and " + _wsRow.lNumNFCe.ToString() + " between NumINI and NumFIM";
                wherefilter += " and caixa = " + _wsRow.nCaixa.ToString();
                wherefilter += " and serie = " + _wsRow.iSerieNFCe.ToString();
                wherefilter += " and filial = " + _wsRow.nLojaNFCe.ToString();

                if (!string.IsNullOrEmpty(_wsRow.strDataRec))
                {
                    wherefilter += " and data = '" + Convert.ToDateTime(_wsRow.strDataRec).ToString("yyyy-MM-dd") + "'";
                }

                if (!string.IsNullOrEmpty(wherefilter))
                {
                    // The "1=1" lets every clause start with " and ". For number 150, register 2,
                    // series 1 and branch 3 with no date, the result is " where 1=1 and 150
                    // between NumINI and NumFIM and caixa = 2 and serie = 1 and filial = 3".
                    wherefilter = " where 1=1" + wherefilter;
                }

                return wherefilter;
            }
            catch (Exception ex)
            {
                // A strDataRec that Convert.ToDateTime cannot parse also ends up here, so the
                // caller gets "" and no partial clause.
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "RetornarCriterioWSFxInut");
                return "";
            }
        }

        /// <summary>
        /// Returns the text between the first "&lt;tag&gt;" and the first "&lt;/tag&gt;" in the
        /// string. It returns "" for null or empty input, for a missing tag, and for any exception.
        /// </summary>
        public static string RetornarValorTagXML(string _strXML, string _tag)
        {
            try
            {
                if (_strXML == null || _tag == null || _strXML.Length == 0 || _tag.Length == 0) { return ""; }

                string strtagI = "<" + _tag + ">";
                string strtagF = "</" + _tag + ">";

                int itagI = _strXML.IndexOf(strtagI, StringComparison.OrdinalIgnoreCase);
                int itagF = _strXML.IndexOf(strtagF, StringComparison.OrdinalIgnoreCase);

                // Only the exact form "<tag>" is searched for, so an opening tag that carries
                // attributes counts as missing and the result is "".
                if (itagI < 0 || itagF < 0) { return ""; }

                // The start is found by "<tag>" and then moved past it. For
                // "<a>x</a>" and tag "a": IndexOf gives 0, plus 3 gives 3, and the length 4-3
                // gives "x". Matching ignores case.
                int inicioConteudo = itagI = itagI + strtagI.Length;

                // When the first closing tag comes before the end of the first opening tag, the
                // length is negative and Substring throws. The catch block logs this and returns
                // "".
                return _strXML.Substring(inicioConteudo, itagF - inicioConteudo) ?? "";
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "RetornarValorTagXML");
                return "";
            }
        }

        /// <summary>
        /// A StringWriter whose Encoding property reports UTF-8. XML writers that target it
        /// therefore declare utf-8 instead of the utf-16 that StringWriter reports by default.
        /// </summary>
        private class Utf8StringWriter : StringWriter
        {
            public override Encoding Encoding => Encoding.UTF8;
        }

        /// <summary>
        /// Returns the numbering gaps of the monthly table NomeTabela for one branch, or for all
        /// branches when iFilialLacuna is 0. When ApenasJaInutilizados is false, the result holds
        /// gap blocks not yet covered by a cydero_fxinut range or by CF-e numbers. When it is true,
        /// the result holds the cydero_fxinut ranges found inside the gaps. Any exception outside
        /// the inner catches is logged and null is returned, not an empty list.
        /// </summary>
        public static async Task<List<Model.WSLacuna>> PesquisarSaltosNumeracao(string NomeTabela, int iFilialLacuna, bool ApenasJaInutilizados)
        {
            try
            {
                string strSQL = "";

                int iCaixa = 0;
                int iSerie = 0;
                int iLoja = 0;

                // The month is read from characters 8-9 of NomeTabela and the two-digit year from
                // characters 10-11. A name shorter than 12 characters makes Substring throw, and
                // the method then returns null.
                int iMes = Int32.Parse(NomeTabela.Substring(8, 2));
                string sAno = NomeTabela.Substring(10, 2);

                string strWhrFilial = "";

                List<Model.WSLacuna> dtretorno = new List<Model.WSLacuna>();

                using (IDbConnection cnt = DBHelper.ConexaoBD())
                {
                    // The scratch table is dropped and created again on every call, so gaps from
                    // an earlier search never mix into this one.
                    strSQL = "DROP TABLE IF EXISTS cydero_saltos_numeracao_tmp;";
                    Model.BaseModel.ExecutaQuery(strSQL, cnt);

                    strSQL = "CREATE TABLE cydero_saltos_numeracao_tmp(inicio int(9) not null default 0, final int(9) not null default 0, caixa int(3) not null default 0, serie int(3) not null default 0, loja int(3) not null default 0)";
                    Model.BaseModel.ExecutaQuery(strSQL, cnt);

                    if (iFilialLacuna > 0) { strWhrFilial = " where loja = " + iFilialLacuna.ToString(); }

                    // Reads each distinct store, register and series combination of the month.
                    // Every combination gets its own gap query below.
                    strSQL = $"SELECT loja, caixa, serie FROM {NomeTabela} ws {strWhrFilial} GROUP BY loja, caixa, serie";

                    DataTable dtEstacoes = Model.BaseModel.ExecutaQueryDT(strSQL, cnt);
                    foreach (DataRow dr in dtEstacoes.Rows)
                    {
                        iCaixa = Convert.ToInt32(dr["caixa"]);
                        iSerie = Convert.ToInt32(dr["serie"]);
                        iLoja = Convert.ToInt32(dr["loja"]);

                        // Uses MySQL user variables. @rownum starts at MIN(num_nfce)-1 and moves
                        // along the numbers in order. For numbers 5, 6 and 9, @rownum starts at 4.
                        // Rows 5 and 6 give final -1 because they match. Row 9 gives inicio 7,
                        // sets @rownum to 9 and gives final 8, which is the gap 7..8. Only
                        // documents dated before today are counted.
                        strSQL = $@"(SELECT @rownum:= @rownum + 1 AS inicio, IF(@rownum = num_nfce, 0, @rownum:= num_nfce)-1 AS final, ws.caixa, ws.serie, ws.loja
                                                FROM (SELECT @rownum:= (SELECT MIN(num_nfce) - 1 FROM {NomeTabela} ws WHERE ws.caixa = {iCaixa} AND ws.serie = {iSerie} AND ws.loja = {iLoja} and ws.data < curdate() )) AS a
                                                JOIN {NomeTabela} ws WHERE ws.caixa = {iCaixa} AND ws.serie = {iSerie} AND ws.loja = {iLoja} and ws.data < curdate() ORDER BY num_nfce);";

                        using (IDataReader drSaltosSeqInut = DBHelper.RecuperaReader(strSQL, cnt))
                        {
                            // The inserts use a second connection, cnt2, because the reader on cnt
                            // stays open until every gap row has been copied.
                            using (IDbConnection cnt2 = DBHelper.ConexaoBD())
                            {
                                while (drSaltosSeqInut.Read())
                                {
                                    strSQL = "insert into cydero_saltos_numeracao_tmp values(" + drSaltosSeqInut["inicio"]?.ToString() + "," + drSaltosSeqInut["final"]?.ToString() + "," + drSaltosSeqInut["caixa"]?.ToString() + "," + drSaltosSeqInut["serie"]?.ToString() + "," + drSaltosSeqInut["loja"]?.ToString() + ")";
                                    Model.BaseModel.ExecutaQuery(strSQL, cnt2);
                                }
                            }
                        }
                    }

                    // In the normal search a gap is dropped when a cydero_fxinut row with a
                    // protocol covers exactly the same start and end. Rows with final -1 are the
                    // non-gap rows from the query above, and the filter drops them in both
                    // branches.
                    if (!ApenasJaInutilizados)
                    {
                        strSQL = $@"SELECT t.*
                                           FROM cydero_saltos_numeracao_tmp t
                                           LEFT outer JOIN cydero_fxinut fx ON fx.Caixa = t.caixa AND fx.Serie = t.serie AND fx.Filial = t.loja AND fx.NumINI = t.inicio AND fx.NumFIM = t.final
                                           WHERE final > -1 AND ({iFilialLacuna} = 0 OR loja = {iFilialLacuna}) AND fx.nProt IS null;";
                    }
                    else
                    {
                        strSQL = $@"SELECT t.*
                                           FROM cydero_saltos_numeracao_tmp t
                                           WHERE final > -1 AND ({iFilialLacuna} = 0 OR loja = {iFilialLacuna});";
                    }

                    foreach (DataRow drSaltos in Model.BaseModel.ExecutaQueryDT(strSQL, cnt).Rows)
                    {
                        Model.WSLacuna item = new Model.WSLacuna();

                        item.iSerieNFCe = Convert.ToInt32(drSaltos["serie"]);
                        item.nCaixa = Convert.ToInt32(drSaltos["caixa"]);
                        item.nLojaNFCe = Convert.ToInt32(drSaltos["loja"]);

                        item.lNumNFCeIni = Convert.ToInt32(drSaltos["inicio"]);
                        item.lNumNFCeFin = Convert.ToInt32(drSaltos["final"]);

                        bool Finalizar = true;
                        // The names look swapped: iIni holds the gap end and iF the gap start,
                        // which then advances as each block closes.
                        long iIni = Convert.ToInt32(drSaltos["final"]);
                        long iF = Convert.ToInt32(drSaltos["inicio"]);

                        int indiceBloco = 0;

                        // Gaps over 1000 numbers are cut into blocks. For a gap of 1..2500 the
                        // passes give 1..1001, 1002..2001 and 2002..2500. iIni holds the gap end
                        // and iF the running block end; item.lNumNFCeIni stays at the gap start,
                        // so each later block starts at start + 1000*indiceBloco + 1.
                        while (Finalizar)
                        {
                            Model.WSLacuna ws = new Model.WSLacuna();

                            ws.iSerieNFCe = item.iSerieNFCe;
                            ws.nCaixa = item.nCaixa;
                            ws.nLojaNFCe = item.nLojaNFCe;


                            if (indiceBloco == 0)
                            {
                                ws.lNumNFCeIni = item.lNumNFCeIni;
                                ws.lNumNFCeFin = item.lNumNFCeFin;
                            }
                            else
                            {
                                ws.lNumNFCeIni = item.lNumNFCeIni + ((1000 * indiceBloco) + 1);
                            }


                            // When the gap end minus the gap start is at most 1000, the block
                            // keeps the whole gap and the loop ends after one pass. A gap of
                            // 1..1001, for example, stays one block of 1001 numbers.
                            if (iIni - item.lNumNFCeIni > 1000)
                            {
                                if (iIni - iF > 1000)
                                {
                                    iF = iF + 1000;
                                    item.lNumNFCeFin = iF;

                                    ws.lNumNFCeFin = iF;
                                    Finalizar = true;
                                }
                                else
                                {
                                    if (iF != iIni)
                                    {
                                        long totalitensrestantes = iIni - iF;
                                        iF = iF + totalitensrestantes;
                                        item.lNumNFCeFin = iF;

                                        ws.lNumNFCeFin = iF;
                                    }
                                    Finalizar = false;
                                }
                            }
                            else
                            {
                                Finalizar = false;
                            }


                            ws.protocolo = "";

                            long lItemControle = ws.lNumNFCeIni;
                            long lLimite = ws.lNumNFCeFin;
                            bool bSaltoProcessado = false;

                            // Tests each number of the block against cydero_fxinut until the first
                            // hit, then ends the block just before that range's start. For block
                            // 100..200 and a range 150..160, numbers 100..149 miss, 150 hits, and
                            // the block becomes 100..149. A hit on the block's first number leaves
                            // the end below the start, and the check further down then drops the
                            // block.
                            if (!ApenasJaInutilizados)
                            {

                                while (lItemControle <= lLimite)
                                {
                                    try
                                    {
                                        strSQL = "SELECT numIni FROM cydero_fxinut WHERE " + lItemControle + " BETWEEN numINI AND numFIM AND Caixa = " + ws.nCaixa + " AND Serie = " + ws.iSerieNFCe + " AND Filial = " + ws.nLojaNFCe + ";";
                                        string numIni = "";
                                        using (IDataReader drInzInu = DBHelper.RecuperaReader(strSQL, cnt))
                                        {
                                            if (drInzInu.Read())
                                            {
                                                numIni = drInzInu.GetInt32(drInzInu.GetOrdinal("numIni")).ToString();
                                                ws.lNumNFCeFin = Int32.Parse(numIni) - 1;
                                                bSaltoProcessado = true;
                                            }
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // A failed lookup is logged and the scan moves on to the
                                        // next number instead of dropping the block.
                                        Util.CriarLog("Erro ao buscar saltos: " + ex.Message + " / " + ex.StackTrace, "Util", "PesquisarSaltosNumeracao");
                                    }


                                    if (lItemControle > lLimite)
                                    {
                                        bSaltoProcessado = true;
                                    }

                                    lItemControle++;

                                    if (bSaltoProcessado) { break; };
                                }
                            }

                            // This loop runs only when ApenasJaInutilizados is true. The first
                            // loop always leaves the counter past lLimite or marks the block
                            // processed, so the condition fails in the normal search. On the first
                            // hit, the whole cydero_fxinut range replaces the block's bounds and
                            // is added to the result. At most one range is added per block.
                            while (!bSaltoProcessado && lItemControle <= lLimite)
                            {
                                try
                                {
                                    strSQL = "SELECT numIni, numFIM FROM cydero_fxinut WHERE " + lItemControle + " BETWEEN numINI AND numFIM AND Caixa = " + ws.nCaixa + " AND Serie = " + ws.iSerieNFCe + " AND Filial = " + ws.nLojaNFCe + ";";

                                    using (IDataReader drInzInu = DBHelper.RecuperaReader(strSQL, cnt))
                                    {
                                        if (drInzInu.Read())
                                        {
                                            ws.lNumNFCeIni = Convert.ToInt64(drInzInu["numIni"]);
                                            ws.lNumNFCeFin = Convert.ToInt64(drInzInu["numFIM"]);

                                            dtretorno.Add(ws);
                                            bSaltoProcessado = true;
                                        }
                                    }

                                    lItemControle++;
                                    if (lItemControle > lLimite)
                                    {
                                        bSaltoProcessado = true;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Util.CriarLog("Erro ao buscar saltos já inutilizados: " + ex.Message + " / " + ex.StackTrace, "Util", "PesquisarSaltosNumeracao");
                                    lItemControle++;
                                    if (lItemControle > lLimite)
                                    {
                                        bSaltoProcessado = true;
                                    }
                                }
                            }

                            // In the search for ranges already made unusable, the block is
                            // finished once it was matched or fully scanned, so the CF-e checks
                            // below do not apply.
                            if (ApenasJaInutilizados && bSaltoProcessado)
                            {
                                indiceBloco++;
                                continue;
                            }

                            //Verifica se existe a possibilidade de ter o cfe ou nfce dentro do intervalo
                            bool bInserirNaLista = true;

                            // The neighbouring tables are named "log", then the store as three
                            // digits, "cfe", the two-digit year and the month. For month 03 of
                            // year 24 and store 5, this gives log005cfe2402 and log005cfe2404. The
                            // store number comes from iLoja.
                            DateTime d = System.Convert.ToDateTime("20" + sAno + "-" + iMes.ToString("00") + "-01");
                            DateTime datamenosummes = d.AddMonths(-1);

                            string strCFEMenosUmMes = "log" + iLoja.ToString("000") + "cfe" + datamenosummes.ToString("yy") + datamenosummes.ToString("MM");

                            DateTime datamaisummes = d.AddMonths(1);

                            string strCFEMaisUmMes = "log" + iLoja.ToString("000") + "cfe" + datamaisummes.ToString("yy") + datamaisummes.ToString("MM");

                            // iRange is the number of values in the block. For 7..8 it is 2, so
                            // the block counts as covered only when the CF-e table holds 2
                            // matching numbers for that register and series.
                            long iRange = ws.lNumNFCeFin - ws.lNumNFCeIni + 1;
                            if (Model.BaseModel.TabelaExiste(strCFEMenosUmMes, cnt))
                            {
                                if (int.Parse(LerNome(strCFEMenosUmMes, "num_cfe between " + ws.lNumNFCeIni.ToString() + " and " + ws.lNumNFCeFin.ToString() + " and Caixa = " + ws.nCaixa.ToString() + " and Serie = " + ws.iSerieNFCe.ToString() + "", "count(num_cfe)", "N", "", "", cnt)) == iRange)
                                {
                                    bInserirNaLista = false;
                                }
                            }

                            // The non-short-circuit & means TabelaExiste is called even after the
                            // previous month already ruled the block out.
                            if (Model.BaseModel.TabelaExiste(strCFEMaisUmMes, cnt) & bInserirNaLista)
                            {
                                if (int.Parse(LerNome(strCFEMaisUmMes, "num_cfe between " + ws.lNumNFCeIni.ToString() + " and " + ws.lNumNFCeFin.ToString() + " and Caixa = " + ws.nCaixa.ToString() + " and Serie = " + ws.iSerieNFCe.ToString() + "", "count(num_cfe)", "N", "", "", cnt)) == iRange)
                                {
                                    bInserirNaLista = false;
                                }
                            }

                            // Drops blocks whose end fell below their start, which happens when
                            // the first loop cut the block at its own first number.
                            if (ws.lNumNFCeFin < ws.lNumNFCeIni & bInserirNaLista)
                            {
                                bInserirNaLista = false;
                            }

                            if (bInserirNaLista)
                            {
                                dtretorno.Add(ws);
                            }

                            indiceBloco++;
                        }
                    }
                }

                return dtretorno;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "PesquisarSaltosNumeracao");
                return null;
            }
        }


        /// <summary>
        /// Returns the base folder for documents and logs, read from the CYDERO_CAMINHO_ARQUIVOS
        /// parameter.
        /// </summary>
        public static string BuscarCaminhoLogsBase()
        {
            string diretorio = DBHelper.LerParametro("CYDERO_CAMINHO_ARQUIVOS", false, 9999);

            // Forward slashes become the platform separator, and then at most one trailing
            // backslash is removed. "C:/dados/" becomes "C:\dados", and the else branch turns that
            // into "C:\dados\CydeRo\". A value of only spaces counts as empty.
            diretorio = diretorio.Replace('/', Path.DirectorySeparatorChar);

            //Verificar a barra final
            diretorio = diretorio.EndsWith("\\") ? diretorio.Remove(diretorio.Count() - 1, 1) : diretorio;

            // An empty parameter falls back to the base directory unchanged, without the CydeRo
            // folder.
            if (diretorio.Trim() == "")
            {
                diretorio = Model.clsGeralBM.RetornaDiretorioBase();
            }
            else
            {
                diretorio += "\\CydeRo\\";
            }


            return diretorio;
        }

        /// <summary>
        /// Builds the folder of a document or log. When strChaveNFe is given, it also appends the
        /// file name made of the type prefix, the key and the suffix. Exceptions are rethrown
        /// unchanged.
        /// </summary>
        public static string ResolverPathLogXML(int Loja, Model.Enums.TipoPath tipopath, Model.Enums.TipoDocumento tipodoc, string strChaveNFe = "")
        {
            try
            {
                string pathLogs;
                string strSubPath = "";
                string strTipoDoc = "";
                string strPathArq = "";
                string strPrefixoChNFe = "";
                string strBaseDIR = BuscarCaminhoLogsBase();

                switch (tipopath)
                {
                    case Model.Enums.TipoPath.Normal:
                        strSubPath = "";
                        strPathArq = "-procNFe.xml";
                        break;
                    case Model.Enums.TipoPath.Cancelamento:
                        strSubPath = "\\Cancelamentos";
                        strPathArq = "-CancNFe.xml";
                        break;
                    case Model.Enums.TipoPath.Inutilizacao:
                        strSubPath = "\\Inutilizados";
                        strPathArq = "-InutNFe.xml";
                        break;
                    case Model.Enums.TipoPath.Denegado:
                        strSubPath = "\\Denegados";
                        strPathArq = "-DenegNFe.xml";
                        break;
                }
                // For NFCe and CFe the document type sets the file suffix and replaces the one
                // chosen from tipopath. An NFCe path therefore always ends in "-procNFe.xml", even
                // for cancellations. The prefix stays empty for any other document type.
                switch (tipodoc)
                {
                    case Model.Enums.TipoDocumento.NFCe:
                        strTipoDoc = "NFCe\\";
                        strPathArq = "-procNFe.xml";
                        strPrefixoChNFe = "NFe";
                        break;
                    case Model.Enums.TipoDocumento.CFe:
                        strTipoDoc = "CFe\\";
                        strPathArq = ".xml";
                        strPrefixoChNFe = "CFe";
                        break;
                }

                // The two log types ignore the store and the document type and use the base
                // folder, then Logs, the year, the month and the day. Logs_Dia_Anterior uses the
                // same layout for the day before the current date.
                if (tipopath == Model.Enums.TipoPath.Logs)
                {
                    pathLogs = strBaseDIR + "Logs\\" + DateTime.Now.Year.ToString("0000") + "\\" + DateTime.Now.Month.ToString("00") + "\\" + DateTime.Now.Day.ToString("00") + "\\";
                }
                else if (tipopath == Model.Enums.TipoPath.Logs_Dia_Anterior)
                {
                    DateTime diaAnterior = DateTime.Now;
                    diaAnterior = diaAnterior.AddDays(-1);

                    pathLogs = strBaseDIR + "Logs\\" + diaAnterior.Year.ToString("0000") + "\\" + diaAnterior.Month.ToString("00") + "\\" + diaAnterior.Day.ToString("00") + "\\";
                }
                else
                {
                    // Any other type gives the base folder, the document folder, "MM-yyyy", then
                    // Dia-dd, then Filial- with the store as at least two digits, then the type's
                    // subfolder. Store 3 with Cancelamento ends in "\Filial-03\Cancelamentos".
                    pathLogs = strBaseDIR + strTipoDoc + DateTime.Now.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00")
                           + "\\Filial-" + Loja.ToString("00") + strSubPath;
                }

                // For NFCe with key K, the file name is "NFeK-procNFe.xml". For CFe it is
                // "CFeK.xml".
                if (strChaveNFe != "")
                {
                    pathLogs = pathLogs + "\\" + strPrefixoChNFe + strChaveNFe + strPathArq;
                }

                return pathLogs;
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Moves the file into ERROS\MM-yyyy\Dia-dd\EMP_INV below its own folder, creating that
        /// folder if needed. File.Move throws when a file with the same name is already there. Any
        /// failure is logged and rethrown.
        /// </summary>
        public static void ValidaEmpresaXML(string TipoArquivo, FileInfo arquivo)
        {
            try
            {
                string _pathLogs = Path.GetDirectoryName(arquivo.FullName);
                _pathLogs = _pathLogs + "\\ERROS\\" + DateTime.Now.Month.ToString("00") + "-" + DateTime.Now.Year.ToString("0000") + "\\Dia-" + DateTime.Now.Day.ToString("00") + "\\EMP_INV";

                if (!Directory.Exists(_pathLogs))
                    Directory.CreateDirectory(_pathLogs);

                File.Move(arquivo.FullName, _pathLogs + "\\" + arquivo.Name);
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "ValidaEmpresaXML");
                throw;
            }
        }

        /// <summary>
        /// Writes xmlConteudo into the EMP_INV error folder for the given file type and logs that
        /// the XML was not processed for the current company. It logs and rethrows on failure.
        /// </summary>
        public static void ValidaEmpresaXML(string TipoArquivo, string xmlLoja, string xmlNome, string xmlCaixa, string xmlConteudo, string empProcessar)
        {
            try
            {
                string _pathLogs = string.Empty;

                // XML_CONT and XML_PEND both place the error folder under "LJ" followed by
                // xmlLoja. XML_PEND falls back to NFCE\PENDENTES under the base folder when no
                // pending folder is configured.
                if (TipoArquivo == "XML_CONT")
                {
                    _pathLogs = string.Format(GetPathPastaCONT() + "\\LJ{0}", string.Format("{0:000}", xmlLoja));
                }

                if (TipoArquivo == "XML_PEND")
                {
                    _pathLogs = GetPathPastaPEND();

                    if (string.IsNullOrEmpty(_pathLogs))
                    {
                        _pathLogs = Model.clsGeralBM.RetornaDiretorioBase() + "\\NFCE\\PENDENTES";
                    }

                    _pathLogs = string.Format(_pathLogs + "\\LJ{0}", string.Format("{0:000}", xmlLoja));
                }

                // ARQ_TRANS takes the base folder from the PATH entry of velrivel.ini, with "" as
                // the default. For any other TipoArquivo the base stays empty.
                if (TipoArquivo == "ARQ_TRANS")
                {
                    DB.ArquivoIni ini = new DB.ArquivoIni(string.Format("{0}velrivel.ini", RetornaDiretorioBaseINI()));
                    _pathLogs = ini.Read("PATH", "RX", "");
                }

                // Adds the same dated ERROS\MM-yyyy\Dia-dd\EMP_INV layout as the FileInfo
                // overload.
                _pathLogs = _pathLogs + "\\ERROS\\" + DateTime.Now.Month.ToString("00") + "-" + DateTime.Now.Year.ToString("0000") + "\\Dia-" + DateTime.Now.Day.ToString("00") + "\\EMP_INV";

                if (!Directory.Exists(_pathLogs))
                    Directory.CreateDirectory(_pathLogs);

                // The file is named xmlNome, a dot, and the register as three digits, so register
                // "7" gives ".007". A non-numeric xmlCaixa makes Convert.ToInt32 throw. The writer
                // replaces any existing file of that name.
                using (StreamWriter SW = new StreamWriter(CombinarDentroDaPasta(_pathLogs, xmlNome + "." + Convert.ToInt32(xmlCaixa).ToString("000"))))
                {
                    SW.WriteLine(xmlConteudo);
                }
            }
            catch (Exception ex)
            {
                CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Util", "ValidaEmpresaXML");
                throw;
            }
            finally
            {
                // This log entry is written on success and on failure alike. It expects xmlNome to
                // have at least 23 characters; a shorter name makes Substring throw here, and that
                // exception takes the place of any exception already in flight.
                CriarLog("Arquivo " + TipoArquivo + " / Erro: " + "XML: " + xmlNome + " não processado, devido está sendo processado na empresa errada. Loja: " + xmlLoja + " - Empresa Atual: " + empProcessar + " / Empresa XML:" + xmlNome.Substring(9, 14), "TransportadorController", "Upload", false, true, false, false, Model.TipoLog.WSlinear);
            }

        }

        /// <summary>
        /// Joins a file name to a folder and throws ArgumentException when the resolved path lands
        /// outside the folder.
        /// </summary>
        private static string CombinarDentroDaPasta(string pasta, string nomeArquivo)
        {
            string pastaCompleta = Path.GetFullPath(pasta).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string caminho = Path.GetFullPath(Path.Combine(pastaCompleta, nomeArquivo));
            // Both paths are fully resolved and the folder ends with a separator before the prefix
            // test. For folder "C:\x", the name "..\y.txt" resolves to "C:\y.txt" and is rejected.
            // A sibling "C:\x2" cannot pass, because the test uses "C:\x\". A rooted name replaces
            // the folder in Path.Combine and fails the test too.
            if (!caminho.StartsWith(pastaCompleta, StringComparison.OrdinalIgnoreCase))
            {
                throw new ArgumentException("Nome de arquivo inválido: " + nomeArquivo);
            }
            return caminho;
        }

        /// <summary>
        /// Replaces null with 0 when TipoRetorno is "N" in any case, and with "" for any other
        /// TipoRetorno. A non-null value comes back unchanged. TipoRetorno is only read when Valor
        /// is null.
        /// </summary>
        public static object VerficaNulo(dynamic Valor, string TipoRetorno = "N")
        {
            if (Valor == null)
            {
                if (TipoRetorno.ToUpper() == "N")
                {
                    return 0;
                }
                else
                {
                    return "";
                }
            }
            return Valor;
        }
    }
}
