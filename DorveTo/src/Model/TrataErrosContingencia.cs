/*
 * Scans a contingency or pending NFC-e folder tree for rejected XML files, recreates the ones that
 * qualify and returns those whose totals pass a check. ListaDir walks store, category, month,
 * subfolder and rejection-code levels and filters code folders with Validar_CodRejeicao. Before a
 * store's files are handled it may rebuild a shared MySQL work table of product NCM/CEST/GTIN
 * flags through ProcessarValidacaoNCM_CEST_GTIN, which grades each NCM/CEST pair with Valida_CEST.
 * Each file's key is looked up in a monthly status table, and only files with one of a few listed
 * statuses go on to XML validation, a rejection-count limit, recreation and a totals check. Every
 * text value spliced into SQL goes through EscapeSql, and files are deleted as they are consumed,
 * so each call changes the folder tree.
 */
using ZenriVan;
using TaltaBex;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Xml;
using CydeRo.Entities;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model
{
    public class TrataErrosContingencia
    {
        /// <summary>
        /// Doubles each backslash and each single quote so the value can sit inside a quoted SQL
        /// literal; null becomes an empty string, so callers never get null back.
        /// </summary>
        private static string EscapeSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Returns true only when the code is one of a fixed set of rejection codes; ListaDir uses
        /// it to decide which code-named folders it will read at all.
        /// </summary>
        public static bool Validar_CodRejeicao(int Codigo)
        {
            try
            {
                if (Extensions.In(Codigo, new[] { 0, 100, 101, 102, 108, 202, 203, 204, 205, 209, 213, 215, 217, 218, 220, 225, 230, 231, 236, 252, 253, 256, 274, 275,
                    290, 297, 382, 386, 391, 397, 402, 410, 441, 442, 462, 463, 464, 502, 526, 532, 558, 562, 573, 574, 577, 578, 579, 580, 590, 604, 611,
                    627, 660, 703, 704, 725, 781, 787, 795, 806, 854, 855, 856, 869, 874, 882, 884, 885, 899, 914, 915, 916, 917, 919, 920, 928, 930, 931,
                    960, 999, 1025, 1111, 1119, 9001, 9003, 9005, 9006, 9007, 9008, 9009, 9010, 9011, 9012, 9013, 9014, 9015, 9016, 9017, 9018, 9019, 9020,
                    9021, 9022, 9999 }))
                    return true;
                return false;
            }
            catch (Exception)
            {
                // The membership test is not expected to throw, but any exception is treated as
                // "not in the set" instead of reaching the caller.
                return false;
            }
        }

        /// <summary>
        /// Grades a CEST against an NCM using the st_cest table: 0 means no problem found, 1 means
        /// the CEST has no row for any prefix of the NCM, and 2 means the CEST matches only a
        /// shorter prefix and not the full 8-character NCM, or that no CEST is given but one exists
        /// for the NCM. A null sNCM throws on Trim and is rethrown.
        /// </summary>
        public static int Valida_CEST(string sNCM, string sCEST)
        {

            try
            {
                string lsSql;
                int liValidaCEST = 0;

                // Builds an OR clause matching tab_ncm against six prefixes of the trimmed NCM, of
                // lengths 2, 4, 5, 6, 7 and 8; for NCM 22021000 these are 22, 2202, 22021, 220210,
                // 2202100 and 22021000.
                lsSql = "tab_ncm = '" + EscapeSql(Util.Left(sNCM.Trim(), 2)) + "' or tab_ncm = '" +
                EscapeSql(Util.Left(sNCM.Trim(), 4));
                lsSql = lsSql + "' or tab_ncm = '" + EscapeSql(Util.Left(sNCM.Trim(), 5)) + "' or tab_ncm = '" +
                EscapeSql(Util.Left(sNCM.Trim(), 6));
                lsSql = lsSql + "' or tab_ncm = '" + EscapeSql(Util.Left(sNCM.Trim(), 7)) + "' or tab_ncm = '" +
                EscapeSql(Util.Left(sNCM.Trim(), 8)) + "'";
                // A CEST that is present is checked against the NCM prefixes; an empty CEST
                // instead takes the else branch and asks whether the table has any CEST for those
                // prefixes.
                if (sCEST != "")
                {
                    // No st_cest row pairs this CEST with any of the prefixes, so the CEST does
                    // not fit the NCM at all.
                    if ((DBHelper.LerNome("st_cest", "tab_cod = '" + EscapeSql(sCEST) + "' and  (" + lsSql + ")", "tab_ncm", "C", "", "", null)) == "")
                    {
                        liValidaCEST = 1;// cest desatualizado
                    }
                    else if ((DBHelper.LerNome("st_cest", "tab_cod = '" + EscapeSql(sCEST) + "' and tab_ncm = '" + EscapeSql(Util.Left(sNCM.Trim(), 8)) + "'", "tab_cod", "C", "", "", null)) == "" &&
             ((DBHelper.LerNome("st_cest", "tab_cod = '" + EscapeSql(sCEST) + "' and (" + lsSql + ")", "tab_cod", "C", "", "", null)) != ""))
                    {
                        // The CEST is listed for some prefix of the NCM but not for the full
                        // 8-character code.
                        liValidaCEST = 2;
                    }
                }
                else
                {
                    // With no CEST given, grade 2 is stored when st_cest has some CEST registered
                    // for the NCM or one of its prefixes.
                    if ((DBHelper.LerNome("st_cest", lsSql, "tab_cod", "C", "", "", null)) != "")
                        liValidaCEST = 2;
                }
                return liValidaCEST;
            }
            catch (Exception)
            {

                // Errors are not handled here; they go to the caller, which in
                // ProcessarValidacaoNCM_CEST_GTIN ends in its log-only catch.
                throw;
            }
        }

        /// <summary>
        /// Rebuilds the es1_validancmWS work table for one store and fills in per-product flags:
        /// ncm (0 valid, 1 empty or unknown, 2 listed with an end date), gtin/ean_valido from the
        /// barcode length, and cest from Valida_CEST. It does nothing for other cStat values, and
        /// it logs errors instead of throwing them.
        /// </summary>
        public static void ProcessarValidacaoNCM_CEST_GTIN(string cStat, int Loja)
        {
            try
            {
                // Only these three status codes cause the table to be rebuilt; ListaDir sets its
                // once-per-store flag by the same test.
                if (cStat == "778" || cStat == "806" || cStat == "611")
                {
                    // The table is dropped and created again on every qualifying call, so any
                    // earlier contents, including another store's rows, are lost.
                    BaseModel.ExecutaQuery("drop table if exists es1_validancmWS");
                    BaseModel.ExecutaQuery("create table es1_validancmWS (" +
                     " es1_cod int(11) not null default 0," +
                     " es1_empresa int(11) not null default 0," +
                     " es1_ncm varchar(8) not null default ''," +
                     " es1_cest varchar(9) not null default ''," +
                     " es1_semelhante int(10) not null default 0," +
                     " ncm int(1) not null default 0," +
                     " cest int(1) not null default 0," +
                     " gtin int(1) not null default 0," +
                     " ean_valido int(1) not null default 0," +
                     " primary key (es1_cod, es1_empresa)," +
                     " index index1 (es1_ncm, es1_cest), " +
                     " index index2 (es1_cest, es1_ncm, ncm, gtin, ean_valido)) engine=" + EvneNex.Repositorio.Ini.Engine);

                    // Loads one row per product of the store from es1 joined to es1p, starting
                    // with ncm and cest at 0 and gtin and ean_valido at 1; the later updates only
                    // change these defaults. Loja is an int, so it is concatenated without
                    // quoting.
                    BaseModel.ExecutaQuery("insert into es1_validancmWS ( es1_cod, es1_empresa, es1_ncm, es1_cest, es1_semelhante, ncm,cest,gtin,ean_valido)" +
                     " select es1.es1_cod,es1.es1_empresa, es1.es1_ncm, " +
                         "es1.es1_cest, es1p.es1_semelhante, 0 as ncm, 0 as cest, 1 as gtin, 1 as ean_valido " +
                  "from es1 inner join es1p on es1.es1_cod = es1p.es1_cod " +
                   "where es1.es1_empresa = " + Loja + " group by es1.es1_cod, es1.es1_empresa order by es1.es1_cod,es1.es1_empresa");

                    // Flags products whose NCM is blank or absent from st_ncm_rfb.
                    BaseModel.ExecutaQuery("update es1_validancmWS me set ncm = 1 where me.es1_ncm = '' or me.es1_ncm not in (select ncm from st_ncm_rfb)");
                    // Runs after the previous update and targets only NCMs that are in st_ncm_rfb
                    // but have a non-null termino, so the two updates do not overwrite each other.
                    BaseModel.ExecutaQuery("update es1_validancmWS me set ncm = 2 where me.es1_ncm in (select ncm from st_ncm_rfb where termino is not null)");

                    // For products with es1a.gtin = 0, a barcode whose numeric value has 8, 12, 13
                    // or 14 digits clears the gtin flag. Casting to unsigned drops leading zeros,
                    // so 0012345678905 counts as 11 digits.
                    BaseModel.ExecutaQuery("update es1_validancmWS val inner join es1a on es1a.es1_cod = val.es1_cod" +
                        " set val.gtin = 0,  val.ean_valido = 1 where es1a.gtin = 0 and (length(cast(es1a.es1_codbarra as unsigned)) in (8,12,13,14))");

                    // Same outcome for 11- or 12-digit values, which covers barcodes that lost
                    // leading zeros in the cast.
                    BaseModel.ExecutaQuery("update es1_validancmWS val inner join es1a on es1a.es1_cod = val.es1_cod" +
                        " set val.gtin = 0,  val.ean_valido = 1 where es1a.gtin = 0 and (length(cast(es1a.es1_codbarra as unsigned)) in (11,12))");

                    // For products with es1a.gtin = 1 and a numeric length outside 8, 11, 12, 13
                    // and 14, gtin stays 1 and ean_valido is set to 0.
                    BaseModel.ExecutaQuery("update es1_validancmWS val inner join es1a on es1a.es1_cod = val.es1_cod" +
                        " set val.gtin = 1,  val.ean_valido = 0 where es1a.gtin = 1 and (length(cast(es1a.es1_codbarra as unsigned)) not in (8,11,12,13,14))");

                    // Runs one check per distinct NCM/CEST pair. A result of 1 stores cest = 1,
                    // a result of 2 stores 2, and 0 leaves the default 0.
                    var dtCEST = BaseModel.ExecutaQueryDT("select es1_ncm, es1_cest from es1_validancmWS group by es1_ncm, es1_cest");
                    foreach (DataRow CEST in dtCEST.Rows)
                    {
                        int liResultadoCEST = Valida_CEST(CEST["es1_ncm"].ToString(), CEST["es1_cest"].ToString());
                        if (liResultadoCEST == 1)
                        {
                            BaseModel.ExecutaQuery("update es1_validancmWS set cest = 1 where es1_ncm = '" + EscapeSql(CEST["es1_ncm"]?.ToString()) + "' and es1_cest = '" + EscapeSql(CEST["es1_cest"]?.ToString()) + "'");
                        }
                        else if (liResultadoCEST == 2)
                        {
                            BaseModel.ExecutaQuery("update es1_validancmWS set cest = 2 where es1_ncm = '" + EscapeSql(CEST["es1_ncm"]?.ToString()) + "' and es1_cest = '" + EscapeSql(CEST["es1_cest"]?.ToString()) + "'");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure in the table rebuild or in the CEST grading is only logged, so
                // ListaDir carries on with whatever state the table was left in.
                Util.CriarLog("Erro ao Processar NCM/CEST: " + ex.Message + " / " + ex.StackTrace, nameof(TrataErrosContingencia), (nameof(ProcessarValidacaoNCM_CEST_GTIN)));
            }
        }

        /// <summary>
        /// Returns the files that were recreated and passed the totals check, an empty list when
        /// none did, or null when the folder is not a contingency/pending folder or when an error
        /// escapes the per-file handling.
        /// </summary>
        public static List<DadosArquivo> ListaDir(string folder, string listaFiliais)
        {

            string tabela = "";
            clsRecriar Recriar = new clsRecriar();
            int Filial = 0;
            int codRejeicao = 0;
            double dblcodRej;
            string DsStatus_Arq = "";
            // The NCM/CEST/GTIN work table is built at most once per store, by the first rejection
            // code of that store that builds it.
            bool JaProcessouValid = false;
            // obj and ProctNFe are passed by ref to RecriarXMLMYSQL and reused for every file, so
            // whatever one call leaves in them is what the next call receives.
            object obj = null;
            string ProctNFe = "";

            DateTime Dataagora = DateTime.Today;
            // The layout-version parameter is read once per call and passed to every recreation.
            string id = EvneNex.DB.DBHelper.LerParametro("PDV_NFCE_VERSAO_LAYOUT", false, 9999);

            // ----- só irá processar pasta de contingência
            if (!folder.ToLower().Contains("contingencia") && !folder.ToLower().Contains("pendente"))
                return null;
            try
            {
                // Expected layout: store folders, then erros, rejeicao_canc or rejeicao_inut, then
                // month folders, then any subfolder, then folders named by rejection code that
                // hold the XML files.
                DirectoryInfo d = new DirectoryInfo(folder);

                List<DadosArquivo> listaArquivo = new List<DadosArquivo>();
                XmlDocument oDadosRetorno = new XmlDocument();

                ProcessamentosNFCe processo = new ProcessamentosNFCe();

                foreach (var dirs in d.GetDirectories())
                {
                    // The store number is the store folder name after its first two characters; a
                    // name that is not numeric there throws and ends the whole scan through the
                    // outer catch.
                    Filial = Convert.ToInt32(dirs.Name.Substring(2));
                    JaProcessouValid = false;
                    // An empty store list means every store folder is processed.
                    if (!string.IsNullOrEmpty(listaFiliais))
                    {
                        if (!clsGeral.ValidaLoja(listaFiliais, Filial))
                        {
                            Util.CriarLog("Loja não permitida para processamento " + Filial, nameof(TrataErrosContingencia), (nameof(ListaDir)));
                            continue;
                        }
                    }

                    Util.CriarLog("Analisar arquivos Loja: " + dirs.FullName);
                    foreach (var folders in dirs.GetDirectories())
                    {
                        // The category folder name is compared in lower case, so the match ignores
                        // case.
                        if (folders.Name.ToLower() == "erros" || folders.Name.ToLower() == "rejeicao_canc" || folders.Name.ToLower() == "rejeicao_inut")// ERROS OFFLIN
                        {
                            #region Erros
                            foreach (var dir in folders.GetDirectories())
                            {
                                // Only the current month and the three before it are read,
                                // compared as MM-yyyy. AddMonths rolls the year back, so in month
                                // 02 the accepted months are 02 and 01 of this year and 12 and 11
                                // of the previous year.
                                if (dir.ToString() == Dataagora.AddMonths(0).ToString("MM-yyyy")
                                    || dir.ToString() == Dataagora.AddMonths(-1).ToString("MM-yyyy")
                                    || dir.ToString() == Dataagora.AddMonths(-2).ToString("MM-yyyy")
                                    || dir.ToString() == Dataagora.AddMonths(-3).ToString("MM-yyyy"))
                                {
                                    foreach (var subDir in dir.GetDirectories())
                                    {
                                        foreach (var cdrejeicao in subDir.GetDirectories())
                                        {
                                            // A code folder is used only if its name is numeric,
                                            // is in the accepted set, and is not in the set that
                                            // clsGeralBM forbids.
                                            if (double.TryParse(cdrejeicao.Name, out dblcodRej) && Validar_CodRejeicao(Convert.ToInt32(cdrejeicao.Name)) && !clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(Convert.ToInt32(cdrejeicao.Name)))
                                            {
                                                // The table rebuild takes the store number from the
                                                // last three characters of the folder name, whereas
                                                // Filial above uses everything after the second
                                                // character.
                                                if (JaProcessouValid == false)
                                                {
                                                    ProcessarValidacaoNCM_CEST_GTIN(cdrejeicao.Name, Convert.ToInt32(Util.Right(dirs.Name, 3)));
                                                    // The flag is set only for the three codes that
                                                    // really rebuild the table, so a different code
                                                    // reached first leaves it false and a later
                                                    // qualifying code still triggers the rebuild.
                                                    JaProcessouValid = cdrejeicao.Name == "778" || cdrejeicao.Name == "806" || cdrejeicao.Name == "611";
                                                }

                                                Util.CriarLog("Analisar arquivos pasta: " + cdrejeicao.FullName);
                                                foreach (var file in cdrejeicao.GetFiles())
                                                {
                                                    Util.CriarLog("Analisar arquivo: " + file.FullName);
                                                    DadosArquivo dArq = new DadosArquivo();
                                                    try
                                                    {
                                                        int iCaixa = 0;
                                                        codRejeicao = Convert.ToInt32(cdrejeicao.Name);
                                                        // The same XmlDocument is reused for every file;
                                                        // Load replaces its content, and the two Replace
                                                        // calls remove either form of XML declaration before
                                                        // the nodes are read.
                                                        oDadosRetorno.Load(file.FullName);
                                                        oDadosRetorno.InnerXml = oDadosRetorno
                                                            .InnerXml
                                                            .Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");

                                                        oDadosRetorno.InnerXml = oDadosRetorno
                                                            .InnerXml
                                                            .Replace("<?xml version=\"1.0\"?>", "");

                                                        dArq.Name = file.Name;
                                                        dArq.FullName = file.FullName;
                                                        // The version and key are read by attribute
                                                        // position, index 1 and index 0, on the first child
                                                        // of the first NFe element, so any change in
                                                        // attribute order shifts the values.
                                                        dArq.sVersaoLayout = oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes.Item(1).InnerText;
                                                        dArq.ChaveNFCe = oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].Attributes.Item(0).InnerText;

                                                        // The register number comes from the last three
                                                        // characters of the full path or, failing that, the
                                                        // three characters before a four-character
                                                        // extension; for abc001.xml that is 001. Files
                                                        // matching neither pattern are logged and skipped.
                                                        if (!int.TryParse(EvneNex.Util.Right(file.FullName, 3), out iCaixa) && !int.TryParse(file.Name.Substring(file.Name.Length - 7, 3), out iCaixa))
                                                        {
                                                            Util.CriarLog("O arquivo " + file.FullName + " não foi identificado número do caixa, não será processado.", "clsGeral", nameof(ListaDir));
                                                            continue;
                                                        }

                                                        dArq.iCaixa = iCaixa;
                                                        dArq.iFilial = Convert.ToInt16(dirs.Name.Substring(2));
                                                        // The header fields are read by child position (1,
                                                        // 4, 5, 6, 11, 13) under the first grandchild of
                                                        // NFe, so the XML layout must keep this element
                                                        // order.
                                                        dArq.lNRV = Convert.ToInt64(oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[1].InnerText);
                                                        dArq.iSerie = Convert.ToInt32(oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[4].InnerText);
                                                        dArq.lNumNFCe = Convert.ToInt64(oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[5].InnerText);
                                                        dArq.iTipoEmiss = Convert.ToInt16(oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[11].InnerText);
                                                        dArq.iTPAmb = Convert.ToInt16(oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[13].InnerText);
                                                        dArq.sDataEmis = oDadosRetorno.GetElementsByTagName("NFe").Item(0).ChildNodes[0].ChildNodes[0].ChildNodes[6].InnerText.Substring(0, 10);
                                                        // The status table is chosen by emission month, a
                                                        // two-digit month followed by a two-digit year, from
                                                        // the first ten characters of the emission date.
                                                        tabela = "wslinear" + Convert.ToDateTime(dArq.sDataEmis).ToString("MMyy") + "_arqs";
                                                        // The first three characters of the key are dropped
                                                        // before the lookup. The status is used as text, so
                                                        // a missing row must come back as empty for the
                                                        // blank test below to accept the file.
                                                        DsStatus_Arq = EvneNex.DB.DBHelper.LerNome(tabela, "chavenfe = '" + EscapeSql(dArq.ChaveNFCe.Substring(3)) + "'", "status_arq", "C").ToString();

                                                        // Only these status values, or none, let the file be
                                                        // retried; any other status means the file was
                                                        // already handled, and it is deleted.
                                                        if (DsStatus_Arq.Trim() == "3" || DsStatus_Arq.Trim() == "5" || DsStatus_Arq.Trim() == "9" ||
                                                            DsStatus_Arq.Trim() == "" || DsStatus_Arq.Trim() == "0")
                                                        {
                                                            // The file goes on only if this store-level XML
                                                            // check accepts it for this rejection code.
                                                            if (processo.ValidarXML_NCM_CEST_GTIN(codRejeicao, oDadosRetorno.InnerXml, Filial))
                                                            {
                                                                int v_QtdRej = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome(tabela, "chavenfe = '" + EscapeSql(dArq.ChaveNFCe.Substring(3)) + "'", "QtdRej", "N"));
                                                                // For code 539 the file is not sent again once any
                                                                // rejection has been counted; the file at the
                                                                // store-folder path with the same name is deleted.
                                                                if (codRejeicao == 539 && v_QtdRej >= 1)// processar somente 1 vez, 
                                                                {
                                                                    Util.CriarLog("NFe rejeitada com código 539 anteriormente. Arquivo não será reenviado para evitar rejeição 656.");
                                                                    if (File.Exists(dirs.FullName + "\\" + dArq.Name))
                                                                        File.Delete(dirs.FullName + "\\" + dArq.Name);
                                                                }
                                                                else if (codRejeicao != 539 &&        // Já verificado acima
                                                                        (codRejeicao == 0 || codRejeicao >= 999 || v_QtdRej <= clsGeral.QtdMaxRejeicoes))
                                                                {
                                                                    // Other codes are retried while the count is within
                                                                    // clsGeral.QtdMaxRejeicoes, and codes 0 and 999 or
                                                                    // above are retried whatever the count. The key is
                                                                    // copied because RecriarXMLMYSQL may change it by
                                                                    // ref, and the new value is stored when the call
                                                                    // succeeds.
                                                                    string sChaveNFCe = dArq.ChaveNFCe;
                                                                    // The recreated file is expected at the store folder
                                                                    // under the original file name, which is the path
                                                                    // loaded right after.
                                                                    if (Recriar.RecriarXMLMYSQL(ref sChaveNFCe, ref obj, ref ProctNFe, dArq.iFilial.ToString(), dArq.iCaixa.ToString(), dArq.iSerie.ToString(), dArq.lNumNFCe.ToString(),
                                                                        dArq.lNRV.ToString(), false, dArq.sDataEmis, dArq.sDataEmis, id, dArq.iTPAmb, dirs.FullName + "\\" + dArq.Name))
                                                                    {
                                                                        dArq.ChaveNFCe = sChaveNFCe;
                                                                        XmlDocument vetorVerifica = new XmlDocument();
                                                                        // The recreated file is reloaded and its declaration
                                                                        // removed the same way as above before the totals
                                                                        // are checked.
                                                                        vetorVerifica.Load(dirs.FullName + "\\" + dArq.Name);

                                                                        //  retirar a tag <?xml version="1.0" encoding="utf-8" ?> do arquivo
                                                                        var sDocumento = vetorVerifica.InnerXml;
                                                                        sDocumento = sDocumento.Replace("<?xml version=\"1.0\" encoding=\"utf-8\"?>", "");
                                                                        sDocumento = sDocumento.Replace("<?xml version=\"1.0\"?>", "");
                                                                        vetorVerifica.LoadXml(sDocumento);

                                                                        // The totals check runs on the inner XML of the
                                                                        // document's first child.
                                                                        if (ProcessamentosNFCe.ValidarTotaisNFCe(vetorVerifica.FirstChild.InnerXml))
                                                                        {
                                                                            Util.CriarLog(("Arquivo corrigido e recriado automaticamente: " + file.FullName), "clsGeral", nameof(ListaDir));
                                                                            // Only after the recreated file passes is the
                                                                            // original rejected file deleted and the entry
                                                                            // returned; a failure removes the recreated file
                                                                            // instead and keeps the original for a later run.
                                                                            if (File.Exists(file.FullName))
                                                                                File.Delete(file.FullName);

                                                                            listaArquivo.Add(dArq);
                                                                        }

                                                                        else
                                                                        {
                                                                            if (File.Exists(dirs.FullName + "\\" + dArq.Name))
                                                                                File.Delete(dirs.FullName + "\\" + dArq.Name);

                                                                            Util.CriarLog(("Não foi possível validar os valores totais do arquivo: " + dirs.FullName + "\\" + dArq.Name), "clsGeral", nameof(ListaDir));
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                        else
                                                        {
                                                            // Files whose status shows they were already
                                                            // processed are logged and deleted from the
                                                            // rejection folder.
                                                            Util.CriarLog("Arquivo já foi processado: " + file.FullName + " - Status_Arq = " + DsStatus_Arq.Trim(), "clsGeral", nameof(ListaDir));

                                                            if (File.Exists(file.FullName))
                                                                File.Delete(file.FullName);
                                                        }
                                                    }

                                                    catch (Exception err)
                                                    {
                                                        // An error on one file is logged and the loop moves
                                                        // on to the next file, leaving that file in place.
                                                        Util.CriarLog("Erro ao tentar ler informações do arquivo " + file.FullName + " => " + err.Message + " / " + err.StackTrace, nameof(TrataErrosContingencia), (nameof(ListaDir)), false, true);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            #endregion
                        }
                    }
                }

                // The list holds only files that were recreated and passed the totals check; the
                // rest were skipped, deleted or logged.
                return listaArquivo;
            }
            catch (Exception ex)
            {
                // Any error outside the per-file try, such as a bad store folder name or an
                // unreadable directory, ends the whole scan with null, and files already handled
                // stay deleted.
                Util.CriarLog("Erro ao tentar recriar arquivo XML em ERRO. =>" + ex.Message + " / " + ex.StackTrace, nameof(TrataErrosContingencia), (nameof(ListaDir)), false, true);
                return null;
            }
        }
    }
}
