/*
 * Records pending cancellations in monthly tables named after the month and two-digit year.
 * CriarTabelaWsLinearCancPend works out the table for a sale date, creates it when a probe of its
 * ids returns 0, and returns its name, or an empty string on error. Inserir writes one
 * cancellation into the table for the cancellation date, using the same naming, so that table must
 * already exist for the insert to succeed. ExtrairXml copies the text of a tag out of an XML
 * string into a ref parameter.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using EvneNex.DB;

namespace EvneNex.Entities.Vendas
{
    public class wsLinear_CancPend : Model.BaseModel
    {

        /// <summary>
        /// Cria tabela se as mesmas não existir
        /// </summary>
        public string CriarTabelaWsLinearCancPend(DateTime _DataVenda)
        {
            if (_DataVenda.Year < 2000) { _DataVenda = DateTime.Now;}
            // The month and two-digit year of the sale pick the monthly table; month 3 of 2024
            // gives "wsLinear0324_CancPend". An unset or pre-2000 date takes the current month.
            string tabelaName = "wsLinear" + _DataVenda.ToString("MMyy") + "_CancPend";

            string cSQL = "";

            try
            {
                // Reads one id above zero from the table. A result of 0 leads to the CREATE, which
                // uses IF NOT EXISTS, so an existing but empty table is left untouched.
                if (Convert.ToInt32(DBHelper.LerNome(tabelaName, "id > 0 limit 1", "id", "N")) == 0)
                {

                    cSQL = "CREATE TABLE if not exists " + tabelaName + " (";
                    cSQL = cSQL + "`id` INT(10) NOT NULL AUTO_INCREMENT,";
                    cSQL = cSQL + "`caixa` INT(4) NOT NULL DEFAULT '0',";
                    cSQL = cSQL + "`loja` INT(3) NOT NULL DEFAULT '0',";
                    cSQL = cSQL + "`dataCanc` DATE NULL DEFAULT NULL, ";
                    cSQL = cSQL + "`datahora_rec_ws` VARCHAR(25) NULL DEFAULT NULL,";
                    cSQL = cSQL + "`rv` INT(10) NOT NULL DEFAULT '0',";
                    cSQL = cSQL + "`num_nfce` INT(10) NOT NULL DEFAULT '0',";
                    cSQL = cSQL + "`chaveNFe` VARCHAR(50) NOT NULL DEFAULT '',";
                    cSQL = cSQL + "`WsMotivo` VARCHAR(300) NOT NULL DEFAULT '',";
                    cSQL = cSQL + "`WsCstat` INT(3) NOT NULL DEFAULT '0',";

                    cSQL = cSQL + "PRIMARY KEY(`id`),";
                    cSQL = cSQL + "INDEX `idx_ws01` (`id`),";
                    cSQL = cSQL + "INDEX `idx_ws02` (`dataCanc`),";
                    cSQL = cSQL + "INDEX `idx_ws03` (`chaveNFe`),";
                    cSQL = cSQL + "INDEX `idx_ws04` (`loja`),";
                    cSQL = cSQL + "INDEX `idx_ws06` (`caixa`),";
                    cSQL = cSQL + "INDEX `idx_ws07` (`rv`),";
                    cSQL = cSQL + "INDEX `idx_ws08` (`num_nfce`),";
                    cSQL = cSQL + "INDEX `idx_ws09` (`num_nfce`, `rv`),";
                    cSQL = cSQL + "INDEX `idx_ws10` (`chaveNFe`, `rv`),";
                    cSQL = cSQL + "INDEX `idx_ws11` (`caixa`, `loja`, `dataCanc`),";
                    cSQL = cSQL + "INDEX `idx_ws12` (`loja`,`dataCanc`,`caixa`,`chaveNFe`)";
                    // The storage engine comes from Repositorio.Ini.Engine, and ids start at 2.
                    cSQL = cSQL + ") COLLATE = 'latin1_swedish_ci' ENGINE =  " + Repositorio.Ini.Engine + " AUTO_INCREMENT = 2";

                    ExecutaQuery(cSQL, true, true);
                }

                return tabelaName;
            }
            catch (System.Data.Odbc.OdbcException oex)
            {
                Util.CriarLog("Erro ao CriarTabela: " + oex.Message + " / " + oex.StackTrace + " / csql: " + cSQL, "wsLinear_CancPend", "CriarTabelaWsLinearCancPend", false, true);
                // ODBC errors are logged with the SQL and passed, with this table's name, to the
                // corruption check. Both catch paths return an empty string, so callers have to
                // treat an empty name as failure.
                Util.VerificaErroCorrompimento(oex.Message, System.Runtime.InteropServices.Marshal.GetExceptionCode(), tabelaName, "");
                return "";
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "wsLinear_CancPend", "CriarTabelaWsLinearCancPend", false, true);
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "wsLinear_CancPend", "CriarTabelaWsLinearCancPend", false, true);
                return "";
            }
        }

        public bool Inserir(int caixa, int loja, string dataCanc, string nRV, string nNFCe, string chaveNfe, string xMotivo = "", int cStat = 0)
        {
            string csql = "";
            try
            {
                // dataCanc must parse as a date, and nRV and nNFCe as 64-bit integers. A value
                // that fails to convert throws, which is logged with whatever SQL was built and
                // then rethrown.
                string tabela = "wsLinear" + Convert.ToDateTime(dataCanc).ToString("MMyy") + "_CancPend";
                Util.CriarLog("Inserindo registro na Cancel Pendente DataCanc: " + dataCanc + " DataWS: " + DateTime.Now.ToString("dd-MM-yyyy") + " RV: " + nRV + " NumNFCe: " + nNFCe + " ChaveNFe: " + chaveNfe + " Motivo: " + xMotivo + " cStat: " + cStat.ToString());

                // Backslashes and single quotes are doubled so the key and reason stay inside
                // their quoted SQL literals. For example, it's becomes it''s, and a null becomes
                // an empty string.
                string chave = (chaveNfe ?? "").Replace("\\", "\\\\").Replace("'", "''");
                string motivo = (xMotivo ?? "").Replace("\\", "\\\\").Replace("'", "''");

                csql = "insert into " + tabela + "(caixa, loja, dataCanc, datahora_rec_ws, rv, num_nfce, chaveNFe, WsMotivo, WsCstat) values(";
                // dataCanc is stored as a yyyy-MM-dd date. datahora_rec_ws gets the local time of
                // the insert as text.
                csql = csql + caixa.ToString() + "," + loja.ToString() + ",'" + Convert.ToDateTime(dataCanc).ToString("yyyy-MM-dd") + "','" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "'," + Convert.ToInt64(nRV).ToString() + "," + Convert.ToInt64(nNFCe).ToString() + ",'" + chave + "','" + motivo + "'," + cStat.ToString() + ")";

                ExecutaQuery(csql);

                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace + " / csql: " + csql, "wsLinear_CancPend", "Inserir", false, true);
                throw;
            }
        }

        public void ExtrairXml(string xXml, string xTag, ref string xRetorno)
        {
            try
            {
                // Matches only elements below the root whose name has no namespace and equals
                // xTag. Each match overwrites xRetorno, so the last one wins, and with no match
                // xRetorno keeps the value passed in.
                var documentoXml = XDocument.Parse(xXml);

                var doc = from desc in documentoXml.Root.Descendants(xTag) select desc;

                foreach (XElement desc in doc)
                {
                    xRetorno = desc.Value;
                }
            }
            catch (Exception ex)
            {

                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "wsLinear_CancPend", "ExtrairXml", false, true);
                // Malformed XML is logged and rethrown rather than leaving xRetorno silently
                // unchanged.
                throw;
            }
        }
    }
}
