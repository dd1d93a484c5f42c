/*
 * Runs four manual maintenance routines chosen from a combo box: signing NFC-e XML files with a QR
 * code supplement, finding items repeated across cupons in a monthly fiscal log and staging them
 * as product collection rows, removing indentation from XML files, and computing a check digit.
 * CarregarProcessamentos fills the combo box in enum order, and ValidaCampos checks filial and the
 * date range. ExecutarProcessamento then dispatches to the private routine, which reports its
 * outcome through the ref Retorno string and message boxes. The duplicate-item path has two
 * stages: the loader builds a temporary table from the log, and the inserter walks the joined
 * rows. VersaoPDV and ClsItemData stand apart from the dispatcher.
 */
using GalnoNor;
using VelleTo;
using TaltaBex;
using RenveLio;
using System;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using EvneNex;
using EvneNex.Model;
using EvneNex.Services;

namespace CydeRo.Model
{
    public static class ProcessamentosAutomaticos
    {

        /// <summary>
        /// The numeric values match the two-digit prefixes of the combo box entries; for example,
        /// '03 - Remover Identação XML' corresponds to RemoverIdentacao = 3.
        /// </summary>
        public enum TipoProcAutomatico : int
        {
            AssinarXML = 1,
            IdentificarItensDuplicados = 2,
            RemoverIdentacao = 3,
            CalcularDigitoVerificador = 4
        }

        /// <summary>
        /// Entries are added in enum order, so on an empty combo box the entry index plus one
        /// equals the enum value. Any exception is rethrown unchanged.
        /// </summary>
        public static bool CarregarProcessamentos(ComboBox cboProcessamento)
        {
            try
            {
                cboProcessamento.Items.Add("01 - Assinar XML");
                cboProcessamento.Items.Add("02 - Identificar Itens Duplicados");
                cboProcessamento.Items.Add("03 - Remover Identação XML");
                cboProcessamento.Items.Add("04 - Calcular Digito Verificador");
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// fileDialog is passed only to AssinarXML, and the dates only to the duplicate-item
        /// loader. A value outside the enum does nothing. The method returns true whenever no
        /// exception escapes, because the routines write their errors into Retorno instead of
        /// throwing.
        /// </summary>
        public static bool ExecutarProcessamento(ref string Retorno, TipoProcAutomatico tipoProc, OpenFileDialog fileDialog, int Filial, string dtInicio, string dtFinal)
        {
            try
            {
                switch (tipoProc)
                {
                    case TipoProcAutomatico.AssinarXML:
                        AssinarXML(ref Retorno, fileDialog, Filial);
                        break;

                    case TipoProcAutomatico.IdentificarItensDuplicados:
                        IdentificarItensDuplicados_CarregarItens(ref Retorno, Filial, dtInicio, dtFinal);
                        break;

                    case TipoProcAutomatico.RemoverIdentacao:
                        RemoverIdentacao(ref Retorno);
                        break;

                    case TipoProcAutomatico.CalcularDigitoVerificador:
                        CalcularDigitoVerificador(ref Retorno);
                        break;

                    default:
                        break;
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Output is appended to the existing retorno with +=, while an exception replaces it with
        /// the error text. The digit is joined to the input as text, so input 12345 with a returned
        /// digit 7 gives 123457 on the last line.
        /// </summary>
        private static void CalcularDigitoVerificador(ref string retorno)
        {
            try
            {
                string strEntrada = Microsoft.VisualBasic.Interaction.InputBox(
                    "Informe os dados de entrada",
                    "Informe os dados de entrada", "", 100, 200);

                // IsNullOrEmpty also covers a cancelled InputBox, which returns an empty string.
                if (String.IsNullOrEmpty(strEntrada) || !Util.IsNumeric(strEntrada))
                {
                    MessageBox.Show("Dados de entrada vazio ou inválido. Verifique!", "Calculo Digito Verificador",
                        MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                int dv = Util.Calcula_DV(strEntrada);
                retorno += "Entrada: " + strEntrada + Environment.NewLine;
                retorno += "Digito verificador: " + dv.ToString() + Environment.NewLine;
                retorno += "Entrada com Digito Verificador: " + strEntrada + dv.ToString();
            }
            catch (Exception ex)
            {
                retorno = "Erro: " + ex.Message;
            }
        }

        /// <summary>
        /// Lets the user pick a folder, saves each *.xml file there again into a Corrigidos
        /// subfolder without indentation, and deletes the original. If no folder is chosen, Retorno
        /// is left unchanged.
        /// </summary>
        private static void RemoverIdentacao(ref string Retorno)
        {
            try
            {
                FolderBrowserDialog folderBrowser = new FolderBrowserDialog();
                folderBrowser.Description = "Selecione a pasta onde estão os arquivos XML";
                folderBrowser.ShowNewFolderButton = true;
                if (folderBrowser.ShowDialog() == DialogResult.OK)
                {
                    string strPath = folderBrowser.SelectedPath;
                    DirectoryInfo info = new DirectoryInfo(strPath);
                    XmlDocument xml = new XmlDocument();

                    Util.ValidaPath(strPath + @"\Corrigidos");

                    if (info.GetFiles("*.xml").Length == 0)
                    {
                        Retorno = "Não foi encontrado nenhum arquivo com extensão .XML";
                    }
                    else
                    {
                        foreach (FileInfo fi in info.GetFiles("*.xml"))
                        {
                            try
                            {
                                // Loading with PreserveWhitespace false drops the whitespace-only
                                // nodes. Switching it to true before Save stops XmlDocument from
                                // indenting the output, so the saved file comes out without
                                // indentation.
                                xml.PreserveWhitespace = false;
                                xml.Load(fi.FullName);
                                xml.PreserveWhitespace = true;
                                xml.Save(strPath + @"\Corrigidos\" + fi.Name);
                                // The original is deleted only after both Load and Save succeed. A
                                // file that fails stays in place, is logged, and the loop moves on
                                // to the next file.
                                fi.Delete();
                            }
                            catch (Exception ex)
                            {
                                Retorno = "Ocorreu um erro ao Remover Identação do XML: " + fi.FullName + " Detalhes:" + ex.Message + " / " + ex.StackTrace;
                                Util.CriarLog(Retorno, "Processamentos", "RemoverIdentacao", false, true, false, false);
                            }
                        }

                        // This message replaces any per-file error text the loop wrote into
                        // Retorno, so failed files show only in the log.
                        Retorno = "Processamento Concluído com Sucesso! Os novos arquivos foram criados na pasta " + strPath + @"\Corrigidos\ ";
                    }
                }
            }
            catch (Exception ex)
            {
                Retorno = "Ocorreu um erro na rotina RemoverIdentacao. Detalhes:" + ex.Message + " / " + ex.StackTrace;
                Util.CriarLog(Retorno, "Processamentos", "RemoverIdentacao", false, true, false, false);
            }
        }

        /// <summary>
        /// Finds cupons in the monthly log table whose rv value appears more than twice for the
        /// same caixa and serie within the date range. Their item rows go to
        /// IdentificarItensDuplicados_InserirItens. Only one monthly table is read, which is why
        /// ValidaCampos requires both dates to share month and year.
        /// </summary>
        private static void IdentificarItensDuplicados_CarregarItens(ref string Retorno, int filial, string dtInicio, string dtFinal)
        {
            //ESTA ROTINA OPERA COM ADIÇÃO (+1) DE DADOS NO COLETOR, MAS NÃO COM O LINEAR PDV
            //ASSUMIMOS QUE O CLIENTE DEVE DESATIVAR TODOS OS PDVS DESTA FILIAL PARA ESTA ROTINA

            string strSQL = "", tabela_temp = "", logcfe = "";
            TaltaBex.ProcessamentosNFCe objNFe = new TaltaBex.ProcessamentosNFCe();

            try
            {
                // dtInicio is parsed with the current culture. For filial 7 the table name is
                // log007cfe followed by the two-digit year and month of dtInicio (yyMM).
                logcfe = "log" + filial.ToString("000") + "cfe" +
                    Convert.ToDateTime(dtInicio).ToString("yyMM");

                if (!EvneNex.Model.BaseModel.TabelaExiste(logcfe, null))
                {
                    Retorno = "Não existe a tabela para o período e filial informada, verifique!";
                    MessageBox.Show(Retorno, "Identificar Itens Duplicados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

                // The name comes from objNFe.TabelaTemporaria. The table is dropped first because
                // the following create-if-not-exists would otherwise reuse a leftover table with
                // its old rows.
                tabela_temp = objNFe.TabelaTemporaria(logcfe + "_temp");

                strSQL = "drop table if exists " + tabela_temp;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL, true, true);

                // Groups rows that have a non-empty rv by caixa, serie and rv, and keeps groups
                // with at least three rows. minimo is the lowest num_cfe of each group, and
                // InserirItens treats it as the reference cupom.
                strSQL = "create table if not exists " + tabela_temp + " ";
                strSQL += "(select lc.caixa, lc.serie, lc.dt_doc, lc.num_cfe, lc.rv, ";
                strSQL += "min(lc.num_cfe) as minimo from " + logcfe + " lc ";
                strSQL += "where dt_doc between '" + Convert.ToDateTime(dtInicio).ToString("yyyy-MM-dd") + "' and '";
                strSQL += Convert.ToDateTime(dtFinal).ToString("yyyy-MM-dd") + "' and lc.rv <> '' GROUP BY lc.caixa,lc.serie,lc.rv HAVING COUNT(lc.rv) > 2)";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                strSQL = "CREATE INDEX idx_lc01 on " + tabela_temp + " (caixa,serie,rv)";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                System.Threading.Thread.Sleep(300);
                // Joins each group back to the log on caixa, dt_doc and rv to reach its cupons,
                // then to the table with the trib suffix for their items. vl_opr divided by quant
                // gives a unit price to two decimals. The barcode is taken from the es1a row with
                // the highest es1a_ativo. InserirItens depends on the ordering by rv, num_cfe and
                // item to detect group changes and item sequence.
                strSQL = "SELECT z.rv, t.minimo, lt.num_cfe, lt.caixa, lt.dt_doc, lt.item, lt.codprod, lt.quant, ";
                strSQL += "cast(vl_opr / quant AS DECIMAL(10,2)) as vl_opr, ";
                strSQL += "(select es1_codbarra from es1a where es1_cod = lt.codprod order by es1a_ativo desc limit 1) as codigobarras ";
                strSQL += "FROM " + tabela_temp + " as t ";
                strSQL += "INNER JOIN " + logcfe + " z ON z.caixa = t.caixa AND z.dt_doc = t.dt_doc AND z.rv = t.rv ";
                strSQL += "INNER JOIN " + logcfe + "trib lt ";
                strSQL += "ON lt.caixa = z.caixa AND lt.serie = z.serie AND lt.dt_doc = z.dt_doc AND lt.num_cfe = z.num_cfe ";
                strSQL += "ORDER BY z.rv, lt.num_cfe, lt.item";

                DataTable dt = EvneNex.Model.BaseModel.ExecutaQueryDT(strSQL);

                // With no rows, the query is logged and the user is told, and the finally block
                // still drops the temporary table.
                if (dt != null && dt.Rows.Count > 0)
                {
                    IdentificarItensDuplicados_InserirItens(ref Retorno, filial, dt);
                }
                else
                {
                    Retorno = "Não foram encontrados Itens Duplicados para a filial e período informado.";
                    Util.CriarLog(Retorno + ", csql: " + strSQL, "Processamentos", "IdentificarItensDuplicados_CarregarItens", false, false, false, false);
                    MessageBox.Show(Retorno, "Identificar Itens Duplicados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return;
                }

            }
            catch (Exception ex)
            {
                Retorno = "Ocorreu um erro ao Identificar itens duplicados: " + ex.Message + " / " + ex.StackTrace;
                Util.CriarLog(Retorno + " / csql: " + strSQL, "Processamentos", "IdentificarItensDuplicados_CarregarITens", false, true, false, false);
                MessageBox.Show(Retorno, "IdentificarItensDuplicados", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            finally
            {
                // Drops the temporary table after success, after an empty result and after an
                // error.
                strSQL = "drop table if exists " + tabela_temp;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL, true, true);
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes so the value can sit inside a single-quoted MySQL
        /// literal; for example, a'b\c becomes a''b\\c. A null valor throws.
        /// </summary>
        private static string EscaparTexto(string valor)
        {
            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Walks the ordered rows and stages the items of the non-reference cupons in a temporary
        /// copy of coletor_produto. It then merges them per product and barcode and copies the
        /// result into coletor_produto under one Codigo, with the DEVOLUCAO NFCE reason.
        /// </summary>
        private static void IdentificarItensDuplicados_InserirItens(ref string Retorno, int filial, DataTable dt)
        {
            string strSQL = "", tabela_coletor = "", tabela_coletor_agrupada = "";

            try
            {
                // ValorDuplicado holds the rv of the current group, cupomDuplicado its minimo
                // cupom, and itemValidado the item number last accepted as the reference. Because
                // ValorDuplicado starts at 0, the first row opens a group unless its rv is 0.
                long ValorDuplicado = 0, cupomDuplicado = 0;
                int itemValidado = 1, itemAtual = 1;
                long codigoColeta = 0;
                int motivocoleta_id = 0;
                TaltaBex.ProcessamentosNFCe objNFCe = new TaltaBex.ProcessamentosNFCe();
                tabela_coletor = objNFCe.TabelaTemporaria("coletorproduto_temp");
                tabela_coletor_agrupada = tabela_coletor + "_agrupado";

                strSQL = "drop table if exists " + tabela_coletor;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
                // LIKE copies the structure of coletor_produto, so staged rows can later be copied
                // back column for column. The grouped table copies the staging table in the same
                // way.
                strSQL = "create table if not exists " + tabela_coletor + " like coletor_produto";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
                strSQL = "drop table if exists " + tabela_coletor_agrupada;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
                strSQL = "create table if not exists " + tabela_coletor_agrupada + " like " + tabela_coletor;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                // Every inserted row shares this one Codigo from Util.ProxCod, and a result of 0
                // is raised to 1.
                codigoColeta = Util.ProxCod("coletor_produto", "Codigo");
                if (codigoColeta == 0) codigoColeta++;

                // Reads the tab_cod of the DEVOLUCAO NFCE reason. If the lookup gives 0, the
                // reason is inserted and read again.
                motivocoleta_id = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome("st_motivocoleta", "tab_desc = 'DEVOLUCAO NFCE'", "tab_cod", "N"));
                if (motivocoleta_id == 0)
                {
                    strSQL = "insert into st_motivocoleta(tab_desc,tab_exibegiro) values('DEVOLUCAO NFCE',0)";
                    EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
                    motivocoleta_id = Convert.ToInt32(EvneNex.DB.DBHelper.LerNome("st_motivocoleta", "tab_desc = 'DEVOLUCAO NFCE'", "tab_cod", "N"));
                }

                foreach (DataRow dr in dt.Rows)
                {
                    itemAtual = Convert.ToInt32(dr["item"]);

                    // A new rv starts a group. Its first row, which is the lowest num_cfe given
                    // the ordering, is only recorded and never staged.
                    if (ValorDuplicado != Convert.ToInt64(dr["rv"]))
                    {
                        ValorDuplicado = Convert.ToInt64(dr["rv"]);
                        cupomDuplicado = Convert.ToInt64(dr["minimo"]);
                        itemValidado = Convert.ToInt32(dr["item"]);
                        continue;
                    }

                    // Rows of the minimo cupom only move itemValidado forward, so its items form
                    // the reference sequence.
                    if (cupomDuplicado != Convert.ToInt64(dr["num_cfe"]))
                    {
                        // Example: if the last accepted item is 3 and this row is item 4 of
                        // another cupom, the row becomes the new reference and is skipped. Item 2
                        // or 3 would be staged instead, and staging does not change itemValidado.
                        if (itemAtual > itemValidado) //ignora os itens com numero de sequencia maior que o anterior, pois a venda foi retomada
                        {
                            itemValidado = Convert.ToInt32(dr["item"]);
                            continue;
                        }

                        // Looks for a staged row with the same filial, product, barcode and unit
                        // price. A result of 0 means none, so a new row is inserted; otherwise the
                        // quantity is added to the existing row.
                        double idItemColeta = Convert.ToDouble(EvneNex.DB.DBHelper.LerNome(tabela_coletor, "filial = " + filial.ToString() + " and es1_cod = " +
                            Convert.ToDouble(dr["codprod"]).ToString() + " and CodBarra = '" + EscaparTexto(dr["codigobarras"].ToString()) + "' and Valor = " +
                            Util.FormataDecimalMysql(Convert.ToDecimal(dr["vl_opr"])), "id", "N"));

                        if (idItemColeta == 0)
                        {
                            // Usuario is fixed at 1 and Importado at 0, and DataDigitacao is the
                            // current time.
                            strSQL = "insert into " + tabela_coletor + "(Codigo,CodBarra,Quantidade,Valor,Usuario,";
                            strSQL += "DataDigitacao,Filial,Importado,motivocoleta_id,es1_cod) values(";
                            strSQL += codigoColeta.ToString() + ",'" + EscaparTexto(dr["codigobarras"].ToString()) + "',";
                            strSQL += Util.FormataDecimalMysql(Convert.ToDecimal(dr["quant"])) + ",";
                            strSQL += Util.FormataDecimalMysql(Convert.ToDecimal(dr["vl_opr"])) + ",1,'";
                            strSQL += Util.FormataData(DateTime.Now, 0) + "',";
                            strSQL += filial.ToString() + ",0," + motivocoleta_id.ToString();
                            strSQL += "," + Convert.ToDouble(dr["codprod"]).ToString() + ")";
                        }
                        else
                        {
                            strSQL = "update " + tabela_coletor + " set quantidade = quantidade + ";
                            strSQL += Util.FormataDecimalMysql(Convert.ToDecimal(dr["quant"])) + " ";
                            strSQL += "where id = " + idItemColeta.ToString();
                        }

                        Util.CriarLog("Inserindo/Atualizando na tabela temporária Coleta de item Duplicado: NF " +
                          Convert.ToInt64(dr["num_cfe"]).ToString() + " / RV: " + Convert.ToInt64(dr["rv"]).ToString() +
                          " / item número " + Convert.ToInt64(dr["item"]).ToString() + " / codprod " +
                          Convert.ToDouble(dr["codprod"]).ToString() + " / csql: " + strSQL,
                          "Processamentos", "IdentificarItensDuplicados", false, false, false, false);

                        EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
                        continue;
                    }
                    else itemValidado = Convert.ToInt32(dr["item"]);
                }

                // Groups the staged rows by es1_cod and codbarra, summing quantities and line
                // totals rounded to two decimals. The trailing null fills the column after the ten
                // listed ones, because the insert has no column list.
                strSQL = "insert into " + tabela_coletor_agrupada + " select codigo, codbarra, sum(quantidade) as quantidade, ";
                strSQL += "sum(round(quantidade * valor, 2)) as valor, usuario, datadigitacao, filial, importado, motivocoleta_id, ";
                strSQL += "es1_cod, null from " + tabela_coletor + " group by es1_cod, codbarra";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                // Turns the summed total back into an average unit price. For example, 2 units at
                // 1.50 and 1 unit at 1.20 sum to 3 units and 4.20, which gives 1.40.
                strSQL = "update " + tabela_coletor_agrupada + " set valor = valor / quantidade";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                // This is the only statement that writes to coletor_produto. An exception before
                // it leaves that table unchanged, although the st_motivocoleta insert may already
                // have happened.
                strSQL = "insert into coletor_produto(codigo, codBarra, Quantidade, valor, Usuario, DataDigitacao, Filial, Importado, motivocoleta_id, es1_cod) (select codigo, codBarra, Quantidade, valor, Usuario, DataDigitacao, Filial, Importado, motivocoleta_id, es1_cod ";
                strSQL += "from " + tabela_coletor_agrupada + ")";
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                Retorno = "Processamento concluído. Os itens foram inseridos na tabela de coleta de produto, ";
                Retorno += "e poderão ser importados na tela de Nota Fiscal de Saída, na aba de itens através da opção '";
                Retorno += "Importar arquivo', e em seguida em 'Importação por Tabela'";

                Util.CriarLog(Retorno, "Processamentos", "IdentificarItensDuplicados_InserirItens", false, false, false, false);

                MessageBox.Show(Retorno, "Identificar Itens Duplicados", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            catch (Exception ex)
            {
                Retorno = "Ocorreu um erro ao Identificar itens duplicados: " + ex.Message + " / " + ex.StackTrace;
                Util.CriarLog(Retorno + " / csql: " + strSQL, "Processamentos", "IdentificarItensDuplicados_CarregarITens", false, true, false, false);
                MessageBox.Show(Retorno, "IdentificarItensDuplicados_InserirItens", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
            finally
            {
                // Drops both staging tables whether the run succeeded or failed.
                strSQL = "drop table if exists " + tabela_coletor;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);

                strSQL = "drop table if exists " + tabela_coletor_agrupada;
                EvneNex.Model.BaseModel.ExecutaQuery(strSQL);
            }
        }

        /// <summary>
        /// Takes every file in a chosen folder and rebuilds its NFe element with an infNFeSupl QR
        /// code block. It then signs the element with clsNFCe.AssinarValidar, wraps it in nfeProc
        /// together with any protNFe found in the source, and saves it under a folder named for the
        /// day.
        /// </summary>
        private static void AssinarXML(ref string Retorno, OpenFileDialog fileDialog, int Filial)
        {
            try
            {
                XmlDocument xmlProt = null;
                string xmlProtCancel = "", content = "", xmlIN = "", xmlQrCode = "", strretorno = "";

                short PDV_NFCE_TIPO_AMBIENTE = Convert.ToInt16(EvneNex.DB.DBHelper.LerNome("parametro", "pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N"));
                clsNFCe cNfCe = new clsNFCe(new SefazService(PDV_NFCE_TIPO_AMBIENTE, 65));
                clsPlugin cPlugin = new clsPlugin();
                Empresa objEmpresa = new Empresa();
                DataTable dtCertificado = new DataTable();

                objEmpresa = Empresa.LocalizarPorCodigo(Filial, false);
                Util.WS_Download_Certificados(ref dtCertificado, false, Filial);

                string versaoLeiaute = EvneNex.DB.DBHelper.LerNome("parametro", "empresa = " + Convert.ToString(objEmpresa.Emp_Codigo) +
                    " and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C");

                // An empty layout version falls back to 4.00. A version other than 3.10 or 4.00
                // leaves xmlQrCode empty, so no supplement is added.
                if (String.IsNullOrEmpty(versaoLeiaute))
                    versaoLeiaute = "4.00";

                // The folder name uses ddMMyy under Processamentos\AssinarXML of the base
                // directory, so all runs on the same day write into one folder.
                string strDiretorio = EvneNex.Model.clsGeralBM.RetornaDiretorioBase() + @"Processamentos\AssinarXML\" + DateTime.Now.ToString("ddMMyy");
                bool dirExiste = Directory.Exists(strDiretorio);
                if (!dirExiste)
                    Directory.CreateDirectory(strDiretorio);

                using (FolderBrowserDialog folderBrowserDialog = new FolderBrowserDialog())
                {
                    DialogResult result = folderBrowserDialog.ShowDialog();
                    if (result == DialogResult.OK && !string.IsNullOrWhiteSpace(folderBrowserDialog.SelectedPath))
                    {
                        DirectoryInfo directoryInfo = new DirectoryInfo(folderBrowserDialog.SelectedPath);

                        // GetFiles returns every file, not only .xml files. A file that fails to
                        // load, lacks NFe or fails signing is skipped silently by the catch below.
                        foreach (FileInfo fileInfo in directoryInfo.GetFiles())
                        {
                            try
                            {
                                xmlProt = new XmlDocument();
                                xmlProt.Load(fileInfo.FullName);

                                // If protNFe is missing, Item(0) returns null and reading InnerXml
                                // throws. That leaves xmlProtCancel empty, so nothing is appended
                                // later.
                                try
                                {
                                    xmlProtCancel = xmlProt.GetElementsByTagName("protNFe").Item(0).InnerXml;
                                    xmlProtCancel = @"<protNFe versao=""" + versaoLeiaute + @""" > " + xmlProtCancel + "</protNFe>";
                                }
                                catch (Exception)
                                {
                                    xmlProtCancel = "";
                                }

                                content = xmlProt.GetElementsByTagName("NFe").Item(0).InnerXml;
                                xmlIN = @"<NFe>" + content + @"</NFe>";

                                // 3.10 adds only qrCode, while 4.00 adds both qrCode and urlChave.
                                // Both URLs come from SefazService.GetUrl for the emitter's UF in
                                // upper case.
                                switch (versaoLeiaute)
                                {
                                    case "3.10":
                                        xmlQrCode = @"<infNFeSupl><qrCode><![CDATA[" + cNfCe.GerarEndQRCodeXML(xmlIN,
                                       cNfCe.CalculaDigestValueXML(xmlIN, true),
                                       versaoLeiaute, "", "",
                                       SefazService.GetUrl(EvneNex.Sefaz.TipoUrl.QRCode, objEmpresa.UF.ToUpper(), 1)) + "]]></qrCode></infNFeSupl>";
                                        break;

                                    case "4.00":
                                        xmlQrCode = @"<infNFeSupl><qrCode><![CDATA[" + cNfCe.GerarEndQRCodeXML(xmlIN,
                                cNfCe.CalculaDigestValueXML(xmlIN, true),
                                versaoLeiaute, "", "",
                                SefazService.GetUrl(EvneNex.Sefaz.TipoUrl.QRCode, objEmpresa.UF.ToUpper(), 1)) + "]]></qrCode>" +
                                    @"<urlChave>" + SefazService.GetUrl(EvneNex.Sefaz.TipoUrl.Chave, objEmpresa.UF.ToUpper(), 1) + "</urlChave></infNFeSupl>";
                                        break;
                                }

                                // Appends the QR block inside NFe. The namespace declarations are
                                // removed only where they have this exact trailing ' > ' spelling.
                                // AssinarValidar then writes its result back into content by ref
                                // before the nfeProc wrap.
                                content = @"<NFe>" + content + xmlQrCode + "</NFe>";
                                content = content.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\" > ", "");
                                content = content.Replace("xmlns=\"http://www.w3.org/2000/09/xmldsig#\" > ", "");

                                //ASSINATURA DO XML
                                cNfCe.AssinarValidar(content, ref strretorno, ref content, objEmpresa, false, false);

                                //CONCATENANDO O PROTOCOLO CASO O XML JÁ TENHA SIDO TRANSMITIDO
                                content = @"<nfeProc>" + content + xmlProtCancel + "</nfeProc>";

                                Util.ValidaPath(strDiretorio);
                                Util.SalvarXML(content, strDiretorio + @"\" + fileInfo.Name);
                            }
                            catch (Exception)
                            {
                                //nada a apresentar
                            }
                        }

                        // Reported once after the loop, even if every file was skipped. Answering
                        // Yes opens the folder in Explorer.
                        Retorno = @"Os arquivos foram processados e armazenados no caminho " + strDiretorio;
                        if (MessageBox.Show(null, Retorno + "\nDeseja abrir o diretório?", "Assinar XML",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                            System.Diagnostics.Process.Start("Explorer", @strDiretorio);
                    }

                }
            }
            catch (Exception ex)
            {
                Retorno = "Ocorreu um erro ao assinar os XMLs: " + ex.Message + " / " + ex.StackTrace;
                MessageBox.Show(Retorno, "Assinar XMLs", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        /// <summary>
        /// Requires a non-empty Filial. Dates are checked only when both parse; they must then be
        /// in order and fall in the same month and year. A date that does not parse passes here
        /// unchanged.
        /// </summary>
        public static bool ValidaCampos(TipoProcAutomatico tipoProc, string Filial, string dtInicio, string dtFinal)
        {
            try
            {
                if (String.IsNullOrEmpty(Filial))
                {
                    MessageBox.Show("É necessário informar o campo Filial, verifique.", "Execução de Processamento", MessageBoxButtons.OK,
                        MessageBoxIcon.Exclamation);
                    return false;
                }

                if (Util.IsDate(dtInicio) && Util.IsDate(dtFinal))
                {
                    if (Convert.ToDateTime(dtInicio) > Convert.ToDateTime(dtFinal))
                    {
                        MessageBox.Show("Data de início não pode ser maior que a data final, verifique.", "Execução de Processamento", MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation);
                        return false;
                    }

                    // Comparing the MMyyyy strings keeps both dates within one monthly log table.
                    if (Convert.ToDateTime(dtInicio).ToString("MMyyyy") != Convert.ToDateTime(dtFinal).ToString("MMyyyy"))
                    {
                        MessageBox.Show("As datas devem ser do mesmo mês e ano, verifique.", "Execução de Processamento", MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation);
                        return false;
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
        /// Reads ver_driverdll from wslinear_cxlive for the caixa and loja when that column exists.
        /// Otherwise it falls back to the newest cadecf_dados row by dt_atualizacao. If both give
        /// nothing, it returns an empty string and sets strerro. The caixa is padded to three
        /// digits, so 5 becomes 005.
        /// </summary>
        public static string VersaoPDV(int caixa, int loja, ref string strerro)
        {
            string versao = "";

            if (EvneNex.Model.BaseModel.CampoExistente("wslinear_cxlive", "ver_driverdll"))
            {
                versao = EvneNex.DB.DBHelper.LerNome("wslinear_cxlive", "caixa = " + caixa.ToString("000") + " and loja = " + loja.ToString() +
                    " limit 1", "ver_driverdll", "C");
            }

            if (string.IsNullOrEmpty(versao))
            {
                versao = EvneNex.DB.DBHelper.LerNome("cadecf_dados", "num_ecf = " + caixa.ToString("000") + " and num_loja = " +
                    loja.ToString() + " order by dt_atualizacao desc limit 1", "ver_driverdll", "C");
            }

            if (string.IsNullOrEmpty(versao))
            {
                strerro = "Não foi possível validar a versão do Caixa selecionado, verifique!";
                return "";
            }
            else
                return versao;
        }
    }

    public class ClsItemData
    {
        /* 
        * Essa classes serve para em ComboBox cheio de caracteristicas do tipo key-value 
        * colocar o seu conteudo mostrando apenas um valor de sua escolha (Descrição ou Valor) 
        * e fazendo a consulta baseada no valor do outro parâmetro, flexibilizando o seu uso.
        */
        public object Descricao;
        public object Valor;
        public ClsItemData(object NovaDescricao, object NovoValor)
        {
            Descricao = NovaDescricao;
            Valor = NovoValor;
        }

        public override string ToString()
        {
            // The dynamic conversion returns Descricao when it is a string, so a combo box shows
            // the description. A non-string Descricao throws at run time.
            return (dynamic)Descricao;
        }
    }
}
