/*
 * Maps rows of monthly NFC-e tracking tables, named wslinearMMyy_arqs, to objects and back.
 * CriarTabelaWsLinear derives a table name from a sale date, creates the table when a probe for
 * any row with id > 0 returns 0, and then passes the name to EstruturaTabelaWSLinear, which adds
 * columns and indexes to older tables. Gravar and AtualizarAtributos clear and refill the
 * inherited campos list from the instance fields before each call to the inherited Salvar. Reads
 * go through LocalizarPorQuery, which opens a connection and a reader and lets
 * ContruirWsLinearArqs build one instance per row. wsLinear_VerificaXMLAutorizado fills an empty
 * stored XML from a file on disk, but only for keys that have a pending-cancellation entry.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Windows.Forms.VisualStyles;
using MySql.Data.MySqlClient;
using EvneNex.DB;
using EvneNex.Entities.Cadastros;
using EvneNex.Model;

namespace EvneNex.Entities.Vendas
{
    /// <summary>
    /// One row of a wslinearMMyy_arqs table. The DataMember names give the serialized names, and
    /// the campos lists in Gravar and AtualizarAtributos give the column names, which do not always
    /// match the property names.
    /// </summary>
    public class wsLinear_arqs : BaseModel
    {
        #region Atributos


        /// <summary>
        /// Auto-increment primary key of the monthly table. ContruirWsLinearArqs reads it with
        /// GetInt32, so only values that fit in an int are expected.
        /// </summary>
        [DataMember(Name = "id")]
        public long id { get; set; }
        /// <summary>
        /// Kept as text but sent to the database as "Date" in Gravar. ContruirWsLinearArqs reads it
        /// with GetString.
        /// </summary>
        [DataMember(Name = "data")]
        public string data { get; set; }
        /// <summary>
        /// Also text sent as "Date". ContruirWsLinearArqs reads it through ToString, so a NULL
        /// column becomes an empty string here.
        /// </summary>
        [DataMember(Name = "datamov")]
        public string datamov { get; set; }
        /// <summary>
        /// Written under this name in Gravar. The created table declares it as a nullable
        /// VARCHAR(25) column.
        /// </summary>
        [DataMember(Name = "DataHora_rec_ws")]
        public string DataHora_rec_ws { get; set; }
        [DataMember(Name = "hora")]
        public string hora { get; set; }
        /// <summary>
        /// File name of the record. RetoronaIDporNomArq matches it with or without its last four
        /// characters.
        /// </summary>
        [DataMember(Name = "NomeArq")]
        public string NomeArq { get; set; }
        [DataMember(Name = "caixa")]
        public int caixa { get; set; }
        /// <summary>
        /// Read with GetInt32, even though the property is a long.
        /// </summary>
        [DataMember(Name = "rv")]
        public long rv { get; set; }
        [DataMember(Name = "num_nfce")]
        public long num_nfce { get; set; }
        [DataMember(Name = "serie")]
        public int serie { get; set; }
        [DataMember(Name = "loja")]
        public int loja { get; set; }
        /// <summary>
        /// The created table gives this column the default '0' rather than an empty string.
        /// </summary>
        [DataMember(Name = "cpfcnpj")]
        public string cpfcnpj { get; set; }
        /// <summary>
        /// Numeric file type. tipo_arq = 1 rows are the ones RemoverDadosChaveNormal deletes, and
        /// tipo_arq = 3 rows are the ones RetoronaIDporNomArq searches.
        /// </summary>
        [DataMember(Name = "tipo_arq")]
        public int tipo_arq { get; set; }
        [DataMember(Name = "status_arq")]
        public int status_arq { get; set; }
        [DataMember(Name = "info_arq")]
        public string info_arq { get; set; }
        /// <summary>
        /// Persisted to and read from the column info2_arq, not info_arq2.
        /// </summary>
        [DataMember(Name = "info_arq2")]
        public string info_arq2 { get; set; }
        /// <summary>
        /// Access key of the document. The created table makes it a UNIQUE index, so two rows in
        /// one month cannot share a key. LocalizarChaveNFCe derives the month table from characters
        /// 2 to 5 of this key.
        /// </summary>
        [DataMember(Name = "ChaveNFe")]
        public string ChaveNFe { get; set; }
        /// <summary>
        /// Status code returned by the web service. LocalizarChaveNFCe treats 100 and 150 as
        /// authorized.
        /// </summary>
        [DataMember(Name = "WsCstat")]
        public int WsCstat { get; set; }
        [DataMember(Name = "WsxMotivo")]
        public string WsxMotivo { get; set; }
        [DataMember(Name = "WsdhRecbto")]
        public string WsdhRecbto { get; set; }
        [DataMember(Name = "WsNProt_trans")]
        public string WsNProt_trans { get; set; }
        [DataMember(Name = "WsNprot_canc")]
        public string WsNprot_canc { get; set; }
        /// <summary>
        /// Stored as decimal(16,3). AtualizarAtributos always writes it, even when it is zero.
        /// </summary>
        [DataMember(Name = "VlrNFCe")]
        public decimal VlrNFCe { get; set; }
        /// <summary>
        /// Held as a double, passed to Gravar as "Integer", and read back with GetInt64. The
        /// created column is int(9).
        /// </summary>
        [DataMember(Name = "idGED")]
        public double idGED { get; set; }
        /// <summary>
        /// AtualizarAtributos always writes this value, so a zero on the instance resets the
        /// column.
        /// </summary>
        [DataMember(Name = "check_Rx")]
        public int check_Rx { get; set; }
        /// <summary>
        /// LONGTEXT column. wsLinear_VerificaXMLAutorizado stores the file's bytes here as Base64.
        /// Reading a NULL column yields an empty string.
        /// </summary>
        [DataMember(Name = "XMLNFCE")]
        public string XMLNFCE { get; set; }
        [DataMember(Name = "XMLNFCE_CANC")]
        public string XMLNFCE_CANC { get; set; }
        [DataMember(Name = "XMLNFCE_INUT")]
        public string XMLNFCE_INUT { get; set; }
        /// <summary>
        /// The property name differs from the column. It is persisted and read as "nfedevol"
        /// (NFeDevol in the DDL).
        /// </summary>
        [DataMember(Name = "nfedevol")]
        public long NFEDEVOL { get; set; }
        /// <summary>
        /// The table defaults this to 65. Gravar omits it when it is 0 or less, so the database
        /// default applies on insert.
        /// </summary>
        [DataMember(Name = "cod_mod")]
        public int cod_mod { get; set; }

        #endregion

        #region Construtor
        /// <summary>
        /// Construtor da classe
        /// </summary>
        public wsLinear_arqs()
        {
            // Base name only. The methods that build SQL themselves target the monthly
            // wslinearMMyy_arqs tables, while those that use NomeTabela (RetoronaIDporChave
            // without a table, RetoronaIDporNomArq, RemoverDadosChaveNormal) use whatever
            // NomeTabela holds.
            NomeTabela = "wslinear_arqs";
            // Key column name handed to the inherited persistence code, set together with the
            // auto-increment flag.
            NomeCampoId = "nid";
            IdAutoIncrement = true;
        }
        #endregion

        #region Metodos

        /// <summary>
        /// Escapa um valor texto para uso dentro de aspas simples no SQL
        /// </summary>
        /// <param name="valor">Valor a ser escapado</param>
        /// <returns></returns>
        private static string EscaparSql(string valor)
        {
            // Null passes through unchanged. Any other string is escaped by
            // MySqlHelper.EscapeString so that it can sit inside single quotes in the hand-built
            // SQL below.
            return valor == null ? null : MySqlHelper.EscapeString(valor);
        }

        /// <summary>
        /// Retorna a string do nome da tabela criada
        /// Ex.: com a data 20/06/2020
        /// wslinear0620_arqs
        /// </summary>
        /// <param name="_DataVenda">DateTime da movimentação da venda</param>
        /// <returns></returns>
        public string CriarTabelaWsLinear(DateTime _DataVenda)
        {
            // A default DateTime has year 1, so any date before 2000 falls back to the current
            // month instead of producing a "wslinear0101_arqs" style name.
            if (_DataVenda.Year < 2000)
                _DataVenda = DateTime.Now;
            // Example: a sale on 20/06/2020 gives "wslinear0620_arqs". An unset or pre-2000 date
            // takes the current month.
            string wsLinear_Arqs = "wslinear" + _DataVenda.ToString("MMyy") + "_arqs";
            // Declared outside the try so the catch can log whichever statement was last built,
            // including one set by EstruturaTabelaWSLinear through its ref parameter.
            string csql = "";
            try
            {
                // Probes the table for any row with id > 0. The CREATE runs only when LerNome
                // returns 0. Because of "if not exists", an empty table that already exists is
                // left untouched.
                if (Convert.ToInt32(DBHelper.LerNome(wsLinear_Arqs, "id > 0 limit 1", "id", "N")) == 0)
                {
                    // The column list matches the one Gravar writes and ContruirWsLinearArqs
                    // reads, plus PathFile, StatusGED and QtdRej, which only the schema code
                    // touches.
                    csql = "CREATE TABLE if not exists " + wsLinear_Arqs + " (";
                    csql += "`id` INT(10) NOT NULL AUTO_INCREMENT,";
                    csql += "`data` DATE NULL DEFAULT NULL,";
                    csql += "`datamov` DATE NULL DEFAULT NULL, ";
                    csql += "`hora` VARCHAR(10) NOT NULL DEFAULT '',";
                    csql += "`datahora_rec_ws` VARCHAR(25) NULL DEFAULT NULL,";
                    csql += "`NomeArq` VARCHAR(80) NOT NULL DEFAULT '',";
                    csql += "`caixa` INT(4) NOT NULL DEFAULT '0',";
                    csql += "`rv` INT(10) NOT NULL DEFAULT '0',";
                    csql += "`num_nfce` INT(10) NOT NULL DEFAULT '0',";
                    csql += "`serie` INT(3) NOT NULL DEFAULT '0',";
                    csql += "`loja` INT(3) NOT NULL DEFAULT '0',";
                    csql += "`cpfcnpj` varchar(20) NOT NULL DEFAULT '0',";
                    csql += "`vlrNFCe` decimal(16,3) NOT NULL DEFAULT '0',";
                    csql += "`tipo_arq` INT(2) NOT NULL DEFAULT '0',";
                    csql += "`status_arq` INT(2) NOT NULL DEFAULT '0',";
                    csql += "`info_arq` VARCHAR(50) NOT NULL DEFAULT '',";
                    csql += "`info2_arq` VARCHAR(50) NOT NULL DEFAULT '',";
                    csql += "`chaveNFe` VARCHAR(50) NOT NULL DEFAULT '',";
                    csql += "`WsCstat` INT(3) NOT NULL DEFAULT '0',";
                    csql += "`WsxMotivo` VARCHAR(300) NOT NULL DEFAULT '',";
                    csql += "`NFeDevol` int(9) NOT NULL DEFAULT 0,";
                    csql += "`WsdhRecbto` VARCHAR(30) NOT NULL DEFAULT '',";
                    csql += "`WsNProt_trans` VARCHAR(30) NOT NULL DEFAULT '',";
                    csql += "`WsNprot_canc` VARCHAR(30) NOT NULL DEFAULT '',";
                    csql += "`PathFile` VARCHAR(512) NOT NULL DEFAULT '',";
                    csql += "`idGED` int(9) NOT NULL DEFAULT 0,";
                    csql += "`StatusGED` int(1) not null default 0,";
                    csql += "`QtdRej` int(3) NOT NULL DEFAULT 0,";
                    csql += "`check_rx` int(1) NOT NULL DEFAULT 0,";
                    csql += "`cod_mod` INT(3) not null default 65,";
                    csql += "`XMLNFCE` LONGTEXT default null,";
                    csql += "`XMLNFCE_CANC` LONGTEXT default null,";
                    csql += "`XMLNFCE_INUT` LONGTEXT default null,";
                    csql += "PRIMARY KEY(`id`),";
                    csql += "INDEX `idx_ws01` (`id`),";
                    csql += "INDEX `idx_ws02` (`loja`),";
                    csql += "INDEX `idx_ws03` (`caixa`),";
                    csql += "INDEX `idx_ws04` (`data`),";
                    csql += "INDEX `idx_ws05` (`caixa`, `loja`, `data`),";
                    csql += "INDEX `idx_ws07` (`status_arq`),";
                    csql += "INDEX `idx_ws08` (`cpfcnpj`),";
                    csql += "INDEX `idx_ws09` (`chaveNFe`),";
                    csql += "INDEX `idx_ws10` (`chaveNFe`, `NomeArq`),";
                    csql += "INDEX `idx_ws11` (`loja`, `status_arq`),";
                    csql += "INDEX `idx_ws12` (`loja`, `tipo_arq`,`status_arq`),";
                    csql += "INDEX `idx_ws13` (`NomeArq`),";
                    csql += "INDEX `idx_ws14` (`loja`,`data`,`caixa`,`serie`,`num_nfce`,`rv`),";
                    csql += "INDEX `idx_ws15` (`loja`,`StatusGED`),";
                    csql += "INDEX `idx_saltos` (`caixa`, `loja`, `serie`, `num_nfce`),";
                    // Rejects a second row with the same date, register (caixa), number, series
                    // and store, in addition to the unique access key below.
                    csql += "UNIQUE INDEX `data_caixa_num_nfce_serie_loja` (`data`, `caixa`, `num_nfce`, `serie`, `loja`),";
                    csql += "UNIQUE INDEX `chaveNFe` (`chaveNFe`)";
                    // The storage engine comes from the ini settings held by Repositorio.Ini. The
                    // latin1 collation applies to every text column, including the XML ones.
                    csql += ") COLLATE = 'latin1_swedish_ci' ENGINE = " + Repositorio.Ini.Engine + " AUTO_INCREMENT = 2";

                    // Runs only on the create path. Structural upgrades happen in the next step on
                    // every call.
                    BaseModel.ExecutaQuery(csql, true);
                }
                // Runs whether or not the table was just created, so a new table is also passed
                // through the column checks.
                EstruturaTabelaWSLinear(wsLinear_Arqs, ref csql);
                return wsLinear_Arqs;
            }
            catch (Exception er)
            {
                // The return value of "" below tells callers that no usable table name is
                // available.
                Util.CriarLog("Erro ao CriarTabela: " + er.Message + " / " + er.StackTrace + " / csql: " + csql, "Util", "CriarTabelaWSLinear", false);
                Util.VerificaErroCorrompimento(er.Message, er.HResult, wsLinear_Arqs, ""); // Marshal.GetExceptionCode() is Windows-only
                return "";
            }
        }

        /// <summary>
        /// Deve ser usada APENAS para atualizar a estrutura da tabela caso tenha
        /// algum erro no INSERT por tabela não localizada / ERRO 1054
        /// </summary>
        /// <param name="NomeTabela"></param>
        /// <param name="csql"></param>
        private void EstruturaTabelaWSLinear(string NomeTabela, ref string csql)
        {
            // Characters 8-9 of "wslinearMMyy_arqs" are the month and 10-11 are the year. For
            // "wslinear0620_arqs" this gives 06 <= 12 and 20 <= 20, so the ALTERs run. For
            // "wslinear0121_arqs" the year 21 > 20 skips them. A name shorter than 12 characters
            // or with non-digits there throws.
            if (int.Parse(NomeTabela.Substring(8, 2)) <= 12 && int.Parse(NomeTabela.Substring(10, 2)) <= 20)
            {
                // Each ALTER is sent unconditionally, with no check that the column is already
                // present. The last statement stays in csql for the caller's log.
                csql = "alter table " + NomeTabela + " add idGED int(9) not null default 0;";
                BaseModel.ExecutaQuery(csql, true);

                csql = "alter table " + NomeTabela + " add QtdRej int(3) not null default 0;";
                BaseModel.ExecutaQuery(csql, true);

                csql = "alter table " + NomeTabela + " add check_RX int(1) not null default 0;";
                BaseModel.ExecutaQuery(csql, true);

                csql = "alter table " + NomeTabela + " add datahora_rec_ws VARCHAR(25) DEFAULT NULL;";
                BaseModel.ExecutaQuery(csql, true);

                // NFEDEVOL
                csql = "alter table " + NomeTabela + " add NFeDevol int(9) NOT NULL DEFAULT 0";
                BaseModel.ExecutaQuery(csql, true);

                // XMLNFCE
                csql = "alter table " + NomeTabela + " add XMLNFCE LONGTEXT";
                BaseModel.ExecutaQuery(csql, true);

                // XMLNFCE_CANC
                csql = "alter table " + NomeTabela + " add XMLNFCE_CANC LONGTEXT";
                BaseModel.ExecutaQuery(csql, true);

                // XMLNFCE_INUT
                csql = "alter table " + NomeTabela + " add XMLNFCE_INUT LONGTEXT";
                BaseModel.ExecutaQuery(csql, true);

                // StatusGED
                csql = "alter table " + NomeTabela + " add StatusGED int(1) not null default 0 after idGed";
                // Placed right after idGed, so this must run after the idGED column has been added
                // above.
                BaseModel.ExecutaQuery(csql, true);

                // CodMod
                csql = "alter table " + NomeTabela + " add cod_mod INT(3) not null default 65";
                BaseModel.ExecutaQuery(csql, true);

                // The index helper receives a comma-separated column list and an index name,
                // covering the same indexes that a fresh CREATE declares.
                Util.CriarIndex(NomeTabela, "chaveNFe,NomeArq", "idx_ws10");
                Util.CriarIndex(NomeTabela, "loja,status_arq", "idx_ws11");
                Util.CriarIndex(NomeTabela, "loja,tipo_arq,status_arq", "idx_ws12");
                Util.CriarIndex(NomeTabela, "NomeArq", "idx_ws13");
                Util.CriarIndex(NomeTabela, "tipo_arq", "idx_opt_tipo_arq");
                Util.CriarIndex(NomeTabela, "status_arq", "idx_opt_status_arq");
                Util.CriarIndex(NomeTabela, "num_nfce", "idx_opt_num_nfce");
                Util.CriarIndex(NomeTabela, "loja, data, caixa, serie, num_nfce, rv", "idx_ws14");
                Util.CriarIndex(NomeTabela, "loja, StatusGED", "idx_ws15");
            }

            // For every table, whatever its month, these two columns are checked individually
            // against information_schema and added only when absent.
            string[] ListaColunas = { "StatusGED", "cod_mod" };
            int ColunaExiste = 0;
            foreach (string item in ListaColunas)
            {
                Console.WriteLine(item);
                // Counts matching rows in information_schema.columns by table name and column
                // name. The result is read as an int, where 0 means the column is missing.
                ColunaExiste = Convert.ToInt32(DBHelper.LerNome("information_schema.columns", "table_name = '" + NomeTabela + "' and column_name = '" + item + "' limit 2", "count(COLUMN_NAME)", "N", "total"));

                // When a column is found, nothing is sent. Otherwise the switch picks the matching
                // ALTER, and csql keeps that statement for logging.
                if (ColunaExiste == 0)
                {
                    switch (item)
                    {
                        case "StatusGED":
                            csql = "alter table " + NomeTabela + " add StatusGED int(1) not null default 0 after idGed";
                            break;
                        case "cod_mod":
                            csql = "alter table " + NomeTabela + " add cod_mod INT(3) not null default 65";
                            break;
                    }
                    BaseModel.ExecutaQuery(csql, true);
                }
            }
        }

        /// <summary>
        /// Localiza o cupom enviado pelo ECF pela chave da NFCe.
        /// </summary>
        /// <param name="ChaveNFCe"></param>
        /// <returns></returns>
        /// <remarks></remarks>
        public wsLinear_arqs LocalizarChaveNFCe(string ChaveNFCe = "", bool Autorizadas = true)
        {
            try
            {
                // Characters 2-3 of an NF-e/NFC-e access key are the year (AA) and 4-5 the month
                // (MM). A key beginning "352006" gives ano "20" and Mes "06", so the table is
                // wslinear0620_arqs.
                string ano = ChaveNFCe.Substring(2, 2);
                string Mes = ChaveNFCe.Substring(4, 2);
                // With the default empty key, or any key shorter than 6 characters, Substring
                // throws and the catch returns null.
                string NomeTabela = "wslinear" + Mes + ano + "_arqs";

                string csql = "";
                // Autorizadas = true keeps only rows whose WsCstat is 100 or 150. With false, any
                // row for the key is returned.
                if (Autorizadas)
                {
                    csql = "select * from " + NomeTabela + " where chavenfe = '" + EscaparSql(ChaveNFCe) + "' and (wscstat = 100 or wscstat = 150) limit 1";
                }
                else
                {
                    csql = "select * from " + NomeTabela + " where chavenfe = '" + EscaparSql(ChaveNFCe) + "' limit 1";
                }
                // LocalizarPorQuery can return null as well as an empty list. Both cases lead to a
                // null result here.
                List<wsLinear_arqs> lista = LocalizarPorQuery(csql);
                if (lista != null && lista.Count > 0)
                    return lista[0];
                else
                    return null;
            }
            catch (Exception)
            {
                // Covers a missing monthly table as well as a malformed key. Callers cannot tell
                // these apart from "not found".
                return null;
            }
        }

        #region Manipulação dos dados

        /// <summary>
        /// Salva o registro atual na base de dados
        /// </summary>
        /// <param name="BReplace">Indica se vai fazer replace caso tente salvar um registro que já existe na base.</param>
        /// <returns></returns>
        public bool Gravar(bool BReplace = false)
        {
            try
            {
                // campos belongs to the instance and is shared with AtualizarAtributos, so it is
                // cleared before being refilled for this save.
                campos.Clear();
                campos.Add(new Campo("id", id, "Integer"));
                campos.Add(new Campo("data", data, "Date"));
                campos.Add(new Campo("datamov", datamov, "Date"));
                campos.Add(new Campo("hora", hora, "String"));
                campos.Add(new Campo("DataHora_rec_ws", DataHora_rec_ws, "String"));
                campos.Add(new Campo("NomeArq", NomeArq, "String"));
                campos.Add(new Campo("caixa", caixa, "Integer"));
                campos.Add(new Campo("rv", rv, "Integer"));
                campos.Add(new Campo("num_nfce", num_nfce, "Integer"));
                campos.Add(new Campo("serie", serie, "Integer"));
                campos.Add(new Campo("loja", loja, "Integer"));
                campos.Add(new Campo("cpfcnpj", cpfcnpj, "String"));
                campos.Add(new Campo("tipo_arq", tipo_arq, "Integer"));
                campos.Add(new Campo("status_arq", status_arq, "Integer"));
                campos.Add(new Campo("info_arq", info_arq, "String"));
                // The property info_arq2 is written to the column info2_arq.
                campos.Add(new Campo("info2_arq", info_arq2, "String"));
                campos.Add(new Campo("WsCstat", WsCstat, "Integer"));
                campos.Add(new Campo("ChaveNFe", ChaveNFe, "String"));
                campos.Add(new Campo("WsxMotivo", WsxMotivo, "String"));
                campos.Add(new Campo("WsdhRecbto", WsdhRecbto, "String"));
                campos.Add(new Campo("WsNProt_trans", WsNProt_trans, "String"));
                campos.Add(new Campo("WsNProt_canc", WsNprot_canc, "String"));
                campos.Add(new Campo("vlrNFCe", VlrNFCe, "Decimal"));
                // idGED is a double but is tagged "Integer" for the persistence layer.
                campos.Add(new Campo("idGED", idGED, "Integer"));
                campos.Add(new Campo("check_Rx", check_Rx, "Integer"));
                campos.Add(new Campo("XMLNFCE", XMLNFCE, "String"));
                campos.Add(new Campo("XMLNFCE_CANC", XMLNFCE_CANC, "String"));
                campos.Add(new Campo("XMLNFCE_INUT", XMLNFCE_INUT, "String"));
                campos.Add(new Campo("nfedevol", NFEDEVOL, "Integer"));
                // A cod_mod of 0 or less is not sent, so an insert takes the column default of 65.
                if (cod_mod > 0)
                {
                    campos.Add(new Campo("cod_mod", cod_mod, "Integer"));
                }

                // Opens a dedicated connection for this save. The using block disposes it once
                // Salvar returns or throws.
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // BReplace is passed straight through. AtualizaIDGED calls this method with
                    // true so that an existing row is replaced.
                    Salvar(this, BReplace, conexao_);
                }

                return true;
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message + "StackTrace: " + er.StackTrace, "wsLinear_arqs", "Gravar");
                // The exception is logged and then rethrown, so callers must catch it. Gravar
                // never returns false.
                throw;
            }
        }

        /// <summary>
        /// Atualiza um dados do registro na base de dados
        /// </summary>
        /// <param name="WsArqs"></param>
        /// <param name="Condicao">Condição para localizar os dados</param>
        /// <returns></returns>
        public bool AtualizarAtributos(wsLinear_arqs WsArqs, string Condicao)
        {
            try
            {
                // Builds campos from this instance's fields, not from WsArqs. WsArqs and Condicao
                // are handed to Salvar together with the list.
                campos.Clear();

                // Zero, negative, null and (for hora only) empty values are treated as "not set"
                // and left out. As a result, this method cannot write 0 to caixa, rv, num_nfce,
                // serie, loja, tipo_arq, status_arq, WsCstat or nfedevol.
                if (id > 0)
                    campos.Add(new Campo("id", id, "Integer"));

                if (data != null) campos.Add(new Campo("data", data, "Date"));
                if (datamov != null) campos.Add(new Campo("datamov", datamov, "Date"));
                // hora is the only text field that also skips the empty string. Other strings are
                // written whenever they are non-null, including "".
                if (hora != null && hora != "")
                    campos.Add(new Campo("hora", hora, "String"));
                if (DataHora_rec_ws != null)
                    campos.Add(new Campo("DataHora_rec_ws", DataHora_rec_ws, "String"));
                if (NomeArq != null)
                    campos.Add(new Campo("NomeArq", NomeArq, "String"));
                if (caixa > 0)
                    campos.Add(new Campo("caixa", caixa, "Integer"));
                if (rv > 0)
                    campos.Add(new Campo("rv", rv, "Integer"));
                if (num_nfce > 0)
                    campos.Add(new Campo("num_nfce", num_nfce, "Integer"));
                if (serie > 0)
                    campos.Add(new Campo("serie", serie, "Integer"));
                if (loja > 0)
                    campos.Add(new Campo("loja", loja, "Integer"));
                if (cpfcnpj != null)
                    campos.Add(new Campo("cpfcnpj", cpfcnpj, "String"));
                if (tipo_arq > 0)
                    campos.Add(new Campo("tipo_arq", tipo_arq, "Integer"));
                if (status_arq > 0)
                    campos.Add(new Campo("status_arq", status_arq, "Integer"));
                if (info_arq != null)
                    campos.Add(new Campo("info_arq", info_arq, "String"));
                if (info_arq2 != null)
                    campos.Add(new Campo("info2_arq", info_arq2, "String"));
                if (WsCstat > 0)
                    campos.Add(new Campo("WsCstat", WsCstat, "Integer"));
                if (WsxMotivo != null)
                    campos.Add(new Campo("WsxMotivo", WsxMotivo, "String"));
                if (WsdhRecbto != null)
                    campos.Add(new Campo("WsdhRecbto", WsdhRecbto, "String"));
                if (ChaveNFe != null)
                    campos.Add(new Campo("ChaveNFe", ChaveNFe, "String"));
                if (WsNProt_trans != null)
                    campos.Add(new Campo("WsNProt_trans", WsNProt_trans, "String"));
                if (WsNprot_canc != null)
                    campos.Add(new Campo("WsNProt_canc", WsNprot_canc, "String"));
                // These three are added without a condition, so an instance that never set them
                // writes 0 to VlrNFCe, idGED and check_Rx.
                campos.Add(new Campo("VlrNFCe", VlrNFCe, "Decimal"));
                campos.Add(new Campo("idGED", idGED, "Integer"));
                campos.Add(new Campo("check_Rx", check_Rx, "Integer"));
                if (XMLNFCE != null)
                    campos.Add(new Campo("XMLNFCE", XMLNFCE, "String"));
                if (XMLNFCE_CANC != null)
                    campos.Add(new Campo("XMLNFCE_CANC", XMLNFCE_CANC, "String"));
                if (XMLNFCE_INUT != null)
                    campos.Add(new Campo("XMLNFCE_INUT", XMLNFCE_INUT, "String"));
                if (NFEDEVOL > 0)
                    campos.Add(new Campo("nfedevol", NFEDEVOL, "Integer"));

                // Salvar's result is compared with 0, so true means Salvar returned a positive
                // count.
                return Salvar(WsArqs, Condicao) > 0;
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message, "wsLinear_arqs", "AtualizarAtributos");
                // Unlike Gravar, failures here are swallowed and reported only as false.
                return false;
            }
        }

        /// <summary>
        /// Recupera as vendas
        /// </summary>
        /// <returns></returns>
        public static List<wsLinear_arqs> Todos(int limit = 0)
        {
            try
            {
                // Reads the base table wsLinear_arqs, not a monthly one.
                string csql = "select * from wsLinear_arqs ";

                // A limit of 0 or less returns every row.
                if (limit > 0)
                    csql += " limit " + limit.ToString();

                // Returns null when the query fails, so callers must check for null as well as for
                // an empty list.
                return wsLinear_arqs.LocalizarPorQuery(csql);
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message, "wsLinear_arqs", "Todos");
                return null;
            }
        }

        /// <summary>
        /// Retonar o ID da venda
        /// </summary>
        /// <param name="ChaveNFe">Chave de acesso da venda</param>
        /// <param name="nomeTabela">Nome da tabela, caso não localize irá pegar a o NomeTabela da instancia atual</param>
        /// <returns></returns>
        public int RetoronaIDporChave(string ChaveNFe, string nomeTabela = null)
        {
            try
            {
                // Without an explicit table, the instance's NomeTabela is used.
                nomeTabela = (nomeTabela == null) ? NomeTabela : nomeTabela;

                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Returns the id LerNome finds for the escaped key. Any exception, including a
                    // missing table, results in 0.
                    return Convert.ToInt32(DBHelper.LerNome(nomeTabela, "chaveNFe = '" + EscaparSql(ChaveNFe) + "'", "id", "N", "", "", conexao_));
                }
            }
            catch (Exception) { return 0; }
        }

        /// <summary>
        /// Retonar o ID da venda
        /// </summary>
        /// <param name="sNomeArq">Nomer do arquivo</param>
        /// <returns></returns>
        public long RetoronaIDporNomArq(string sNomeArq)
        {
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Matches the name as given or with its last four characters removed, for
                    // example "cupom.xml" and "cupom". Only tipo_arq = 3 rows qualify. A name
                    // shorter than 4 characters, or null, throws inside the try and returns 0.
                    return Convert.ToInt64(DBHelper.LerNome(NomeTabela, "(NomeArq = '" + EscaparSql(sNomeArq) + "' or NomeArq = '" + EscaparSql(sNomeArq.Substring(0, sNomeArq.Length - 4)) + "') and tipo_arq = 3", "id", "N", "", "", conexao_));
                }
            }
            catch (Exception) { return 0; }
        }

        /// <summary>
        /// Retorna se o reginal do Windows do computador é pt_BR
        /// </summary>
        /// <param name="name">Informar o para comparar</param>
        /// <returns></returns>
        public static bool RegionalWindowsOptions(string name = "")
        {
            try
            {
                // Delegates to Util. Any exception becomes false.
                return Util.RegionalWindowsOptions(name);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Verifica se a filial/empresa possui fechamento fiscal
        /// </summary>
        /// <param name="empresa">Número da empresa/filial</param>
        /// <param name="data">Data do fechamento fiscal</param>
        /// <param name="msg">Informar se é para exibir ou não mensagem de fechamento</param>
        /// <returns></returns>
        public bool PossuiFechamentoFiscal(int empresa, DateTime data, bool msg = true)
        {
            try
            {
                // Delegates to Util. Any exception becomes false, meaning "no fiscal closing".
                return Util.PossuiFechamentoFiscal(empresa, data, msg);
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Localiza os arquivos atraves de uma query sql
        /// </summary>
        /// <param name="query">Query que irá ser utilizada na busca</param>
        /// <returns></returns>
        public static List<wsLinear_arqs> LocalizarPorQuery(string query)
        {
            // Starts out empty, but the catch returns null instead of this list.
            List<wsLinear_arqs> Lista = new List<wsLinear_arqs>();
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {

                    // The reader lives inside the connection's using block, so both are disposed
                    // after the list is built.
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conexao_))
                    {
                        // ContruirWsLinearArqs returns null on a row error, and that null is
                        // passed on to the caller unchanged.
                        Lista = wsLinear_arqs.ContruirWsLinearArqs(reader);
                    }
                }
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message + " / StackTrace: " + er.StackTrace, "wsLinear_arqs", "LocalizarPorQuery");
                // Logs the failure, then returns null.
                return null;
            }
            return Lista;
        }

        /// <summary>
        /// Localiza os caixas do wslinear na loja informada
        /// </summary>
        /// <param name="filial">Número da filial</param>
        /// <returns></returns>
        public static IEnumerable<Caixa> LocalizarCaixas(string tabela, int filial, IDbConnection conexao_)
        {
            string csql = "";

            // A filial of 0 or less leaves out the WHERE clause, which lists the registers of
            // every store.
            if (filial > 0)
                csql = " where loja = " + filial;

            // Each distinct (loja, caixa, serie) combination appears once because of the GROUP BY.
            // Since this is an iterator, the query runs only when enumeration begins, so conexao_
            // must still be open then.
            DataTable dt = ExecutaQueryDT(string.Format(
                "SELECT loja, caixa, serie FROM {0} ws {1} GROUP BY loja, caixa, serie", tabela, csql), conexao_);

            // Yields one Caixa per grouped row, with Codigo taken from the caixa column.
            foreach (DataRow item in dt.Rows)
            {
                yield return new Caixa
                {
                    Codigo = Convert.ToInt32(item["caixa"]),
                    Serie = Convert.ToInt32(item["serie"]),
                    Loja = Convert.ToInt32(item["loja"])
                };
            }
        }

        /// <summary>
        /// Remover dados da chave Normal
        /// </summary>
        /// <param name="chaveNFe">Chave do cupom ou NFe</param>
        /// <returns></returns>
        public bool RemoverDadosChaveNormal(string chaveNFe)
        {
            try
            {
                // Removes only tipo_arq = 1 rows for the key from NomeTabela. The result is
                // whatever ExecutaQuery returns.
                return (BaseModel.ExecutaQuery("delete from " + NomeTabela + " where chavenfe = '" + EscaparSql(chaveNFe) + "' and tipo_arq = 1"));
            }
            catch (Exception er)
            {
                Util.CriarLog("Não foi possível remover chave: " + er.Message + " / " + er.StackTrace, "wsLinear_arqs", "RemoverDadosChaveNormal");
                return false;
            }
        }

        /// <summary>
        /// Cria a lista de wsLinear_arqs com base no IDataReader
        /// </summary>
        /// <param name="reader">Reader com os registros para a lista</param>
        /// <remarks>
        /// O elemento reader irá ser fechado após a sua execução
        /// </remarks>
        /// <returns></returns>
        private static List<wsLinear_arqs> ContruirWsLinearArqs(IDataReader reader)
        {
            try
            {
                // Any exception while reading discards the rows already built. The method then
                // returns null, never a partial list.
                List<wsLinear_arqs> Lista = new List<wsLinear_arqs>();
                while (reader.Read())
                {
                    wsLinear_arqs arq = new wsLinear_arqs();
                    arq.id = reader.GetInt32(reader.GetOrdinal("id"));
                    // Read with GetString even though the created column is DATE. This relies on
                    // the provider returning text for it.
                    arq.data = reader.GetString(reader.GetOrdinal("data"));
                    // Uses the indexer plus ToString, so a NULL datamov becomes "" instead of
                    // throwing.
                    arq.datamov = reader["datamov"].ToString();
                    arq.hora = reader.GetString(reader.GetOrdinal("hora"));
                    arq.NomeArq = reader.GetString(reader.GetOrdinal("NomeArq"));
                    arq.caixa = reader.GetInt32(reader.GetOrdinal("caixa"));
                    arq.rv = reader.GetInt32(reader.GetOrdinal("rv"));
                    arq.num_nfce = reader.GetInt32(reader.GetOrdinal("num_nfce"));
                    arq.serie = reader.GetInt32(reader.GetOrdinal("serie"));
                    arq.loja = reader.GetInt32(reader.GetOrdinal("loja"));
                    arq.cpfcnpj = reader.GetString(reader.GetOrdinal("cpfcnpj"));
                    arq.tipo_arq = reader.GetInt32(reader.GetOrdinal("tipo_arq"));
                    arq.status_arq = reader.GetInt32(reader.GetOrdinal("status_arq"));
                    arq.info_arq = reader.GetString(reader.GetOrdinal("info_arq"));
                    arq.info_arq2 = reader.GetString(reader.GetOrdinal("info2_arq"));
                    arq.WsCstat = reader.GetInt32(reader.GetOrdinal("WsCstat"));
                    arq.ChaveNFe = reader.GetString(reader.GetOrdinal("ChaveNFe"));
                    arq.WsxMotivo = reader.GetString(reader.GetOrdinal("WsxMotivo"));
                    arq.WsdhRecbto = reader.GetString(reader.GetOrdinal("WsdhRecbto"));
                    arq.WsNProt_trans = reader.GetString(reader.GetOrdinal("WsNProt_trans"));
                    arq.WsNprot_canc = reader.GetString(reader.GetOrdinal("WsNprot_canc"));
                    arq.VlrNFCe = reader.GetDecimal(reader.GetOrdinal("vlrNFCe"));
                    // idGED is read as a 64-bit integer and widened to the double property.
                    arq.idGED = reader.GetInt64(reader.GetOrdinal("idGED"));
                    arq.check_Rx = reader.GetInt32(reader.GetOrdinal("check_Rx"));
                    // The three XML columns are nullable LONGTEXT. A NULL becomes an empty string.
                    arq.XMLNFCE = reader["XMLNFCE"].ToString();
                    arq.XMLNFCE_CANC = reader["XMLNFCE_CANC"].ToString();
                    arq.XMLNFCE_INUT = reader["XMLNFCE_INUT"].ToString();
                    arq.NFEDEVOL = reader.GetInt32(reader.GetOrdinal("nfedevol"));
                    arq.cod_mod = reader.GetInt32(reader.GetOrdinal("cod_mod"));
                    // Called after the typed fields are set, once per row, with the reader still
                    // positioned on that row.
                    arq.AlimentaValoresCorrentes(reader);

                    Lista.Add(arq);
                }
                return Lista;
            }
            catch (Exception er)
            {
                DBHelper.TrataErroLog(er, MethodBase.GetCurrentMethod());

                Util.CriarLog("Erro: " + er.Message, "wsLinear_arqs", "ContruirWsLinearArqs");
                // The error is recorded twice, through TrataErroLog and through CriarLog, and then
                // the method returns null.
                return null;
            }
        }

        /// <summary>
        /// Atualizar apenas o ID GED
        /// </summary>
        /// <param name="idGED"></param>
        /// <returns></returns>
        public bool AtualizaIDGED(double idGED)
        {
            try
            {
                // The parameter shadows the property, so this.idGED is needed to update the field.
                this.idGED = idGED;
                // Writes the whole record again in replace mode, not just idGED. Every field on
                // the instance is sent as it currently stands.
                Gravar(true);
                return true;
            }
            catch (Exception er)
            {
                // Catches the exception that Gravar rethrows and turns it into false.
                Util.CriarLog("Chave " + ChaveNFe + " falha ao atualizar ID " + idGED + " erro: " + er.Message + " / " + er.StackTrace, "wsLinear_arqs", "AtualizaIDGED", false, false);
                return false;
            }
        }

        public bool wsLinear_VerificaNFeCancPend(int caixa, int loja, string data, string chaveNfe)
        {
            string csql = "";
            try
            {
                // The table and the date both come from data parsed with Convert.ToDateTime under
                // the current culture. For example, "20/06/2020" gives table wsLinear0620_CancPend
                // and dataCanc '2020-06-20'. The result is true when a matching entry with id > 0
                // exists.
                if (Convert.ToInt32(DBHelper.LerNome("wsLinear" + Convert.ToDateTime(data).ToString("MMyy") + "_CancPend", "loja = " + loja + " and caixa = " + caixa + " and dataCanc = '" + Convert.ToDateTime(data).ToString("yyyy-MM-dd") + "' and chaveNFe = '" + EscaparSql(chaveNfe) + "'", "id", "N")) > 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message + " / " + er.StackTrace + " / csql: " + csql, "wsLinear_CancPend", "VerificaNFeCancPend");
                // Errors are logged and rethrown. wsLinear_VerificaXMLAutorizado catches them and
                // returns false.
                throw;
            }
        }

        /// <summary>
        /// Verifica se o XML está vazio ou não, e procura o arquivo na pasta de gravação para atualizar o XML no wslinear_arqs.
        /// </summary>
        /// <param name="caixa"></param>
        /// <param name="loja"></param>
        /// <param name="data"></param>
        /// <param name="chaveNFe"></param>
        /// <returns></returns>

        public bool wsLinear_VerificaXMLAutorizado(int caixa, int loja, string data, string chaveNFe)
        {

            string csql = "";
            string serverAppDataPath = "";
            string path = "";
            string pathImagensServer = "";
            string arqNomeCupom = "";
            byte[] imagem = null;
            string imagemBase64 = "";
            try
            {
                // Only keys with a pending-cancellation entry are examined. Any other key returns
                // false right away.
                if (this.wsLinear_VerificaNFeCancPend(caixa, loja, data, chaveNFe) == true)
                {
                    // Counts the rows for this key whose xmlnfce is NULL or empty. A count of 0
                    // means nothing is missing.
                    if (Convert.ToInt32(DBHelper.LerNome("wslinear" + Convert.ToDateTime(data).ToString("MMyy") + "_arqs", $"chaveNFe = '{EscaparSql(chaveNFe)}' AND (xmlnfce  IS NULL OR xmlnfce  = '')", "coalesce(Count(id),0) as ID")) == 0)
                    {
                        // True here means the check ran and no update was needed.
                        return true;
                    }
                    else
                    {
                        // The file name carries the register as three digits. For example, caixa 5
                        // gives "NFe<key>-procNFe.xml.005".
                        arqNomeCupom = "NFe" + chaveNFe + "-procNFe.xml." + caixa.ToString("000");
                        // The local folder uses today's month and day, not the sale date, for
                        // example "NFCe\06-2020\Dia-20\Filial-01" for store 1. The server path
                        // below uses the sale date.
                        path = clsGeralBM.RetornaDiretorioBase() + "NFCe\\" + DateTime.Now.ToString("MM-yyyy") + "\\Dia-" + DateTime.Now.Day.ToString("00") + "\\Filial-" + loja.ToString("00");
                        path = path + "\\" + arqNomeCupom;
                        // Base folder of the server copy, read from the WSLINEAR_CAMINHO_ARQUIVOS
                        // parameter.
                        serverAppDataPath = DBHelper.LerParametro("WSLINEAR_CAMINHO_ARQUIVOS", false, 9999);
                        // Built from the sale date as "MM-yyyy\Dia-dd\Filial-NN" under
                        // "WSLinear\NFCe".
                        pathImagensServer = serverAppDataPath + "\\WSLinear\\NFCe\\" + Convert.ToDateTime(data).ToString("MM") + "-" + Convert.ToDateTime(data).ToString("yyyy") + "\\Dia-" + Convert.ToDateTime(data).ToString("dd") + "\\Filial-" + loja.ToString("00");
                        pathImagensServer = pathImagensServer + "\\" + arqNomeCupom;
                        // The local copy takes precedence. The server copy is tried only when the
                        // local file is absent.
                        if (File.Exists(path))
                        {
                            imagem = Util.ArquivoToBytes(path);
                        }
                        else if (File.Exists(pathImagensServer))
                        {
                            imagem = Util.ArquivoToBytes(pathImagensServer);
                        }
                        else
                        {
                            // Neither file exists, so the method logs and still returns true, and
                            // the XML column stays empty.
                            Util.CriarLog("Erro:Não encontrado arquivo para reprocessar na pasta de logs - " + arqNomeCupom, "wsLinear_arqs.cs", "wsLinear_VerificaXMLAutorizado");
                            return true;
                        }
                        // Base64 text uses only letters, digits, '+', '/' and '=', so it can be
                        // placed inside the single-quoted literal without escaping.
                        imagemBase64 = Convert.ToBase64String(imagem);
                        // The same empty-XML condition is applied again, so rows already filled
                        // are not overwritten.
                        BaseModel.ExecutaQuery("update wslinear" + Convert.ToDateTime(data).ToString("MMyy") + "_arqs set xmlnfce = '" + imagemBase64 + "' where chaveNFe = '" + EscaparSql(chaveNFe) + "' AND (xmlnfce  IS NULL OR xmlnfce  = '')");
                        return true;
                    }
                }
                else
                {
                    // There is no pending-cancellation entry, so nothing is examined.
                    return false;
                }
            }
            catch (Exception er)
            {
                Util.CriarLog("Erro: " + er.Message + " / " + er.StackTrace + " / csql: " + csql, "wsLinear_arqs", "wsLinear_VerificaXMLAutorizado");
                // Also receives exceptions rethrown by wsLinear_VerificaNFeCancPend. Every failure
                // becomes false.
                return false;
            }
        }

        #endregion

        #endregion

    }

}
