/*
 * Turns a requested load type and a company CNPJ into SQL text, runs it, and returns the rows as
 * one DataTable inside a DataSet. CargasSgrApi and DataUltExportacao first pass the escaped CNPJ
 * to DBHelper.LerNome against the empresa table, then splice the returned filial value into their
 * queries. TipoCarga picks the table, the columns and the filter for each EtipoCarga value, and
 * hands plain selects to MontarSelect. When either of those returns null, CargasSgrApi runs no
 * query and returns an empty DataSet. Read errors are logged through Util.CriarLog and rethrown to
 * the caller.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.Odbc;
using System.Threading.Tasks;
using DorveTo.Enuns.SGRApi;
using DorveTo.Interfaces.SGRApi.Cargas;
using DorveTo.Model.SGRApi;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Repositories.SGRApi
{
    public class CargasSgrApiRepository : ICargasSgrApiRepository
    {
        public async Task<DataSet> CargasSgrApi(EtipoCarga etipoCarga, string cnpj = "1")
        {
            DataSet dataSet = new DataSet();
            string sql = "";

            // The CNPJ goes through LiteralSql because it sits inside a quoted literal. The filial
            // result is inserted into the load queries as it is.
            string filial = DBHelper.LerNome("empresa", "emp_cgc = '" + LiteralSql(cnpj) + "'", "emp_codigo", "N", "", "");
            try
            {
                // TipoCarga sits inside the try, but it catches its own exceptions, so a failure
                // there arrives here as a null string rather than an exception.
                sql = TipoCarga(etipoCarga, filial);
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.SqlServer))
                {
                    // Null comes only from the catch blocks in TipoCarga or MontarSelect. In that
                    // case no reader is opened and the returned DataSet holds no table.
                    if (sql != null)
                    {
                        using (IDataReader reader = DBHelper.RecuperaReader(sql, connection))
                        {
                            DataTable table = new DataTable();
                            // Columns take the reader's names and CLR types, so the table mirrors
                            // whatever column list the chosen query selects.
                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                table.Columns.Add(
                                reader.GetName(i),
                                reader.GetFieldType(i)
                                );

                            }
                            // Copied field by field into new rows with no key columns, so every
                            // row the query returns is kept.
                            while (reader.Read())
                            {
                                DataRow row = table.NewRow();
                                for (int i = 0; i < reader.FieldCount; i++)
                                {
                                    row[i] = reader[i];
                                }
                                table.Rows.Add(row);
                            }
                            dataSet.Tables.Add(table);
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao retornar carga clientes Sgr: " + ex.Message + " StackTrace: " + ex.StackTrace, "CargasSgrApiRepository", "CargaClientes");
                // A bare throw keeps the original stack trace for the caller after the log entry
                // is written.
                throw;
            }

            return dataSet;
        }

        /// <summary>
        /// Builds "select &lt;columns&gt; from &lt;table&gt;" and then appends restricoes verbatim.
        /// For example, table "st_um" with columns {"a","b"} and restricoes "" gives "select  a, b
        /// from st_um".
        /// </summary>
        public string MontarSelect(string tableName, string[] colunas, string restricoes, bool tableCompleta = false)
        {
            try
            {
                string sql = "";
                if (!tableCompleta)
                {
                    sql = "select " + " " + string.Join(", ", colunas) + " " + " from " + tableName;
                }
                else
                {
                    // When tableCompleta is true, colunas is ignored and every column is selected.
                    sql = "select * from " + tableName;
                }

                // Only the exact empty string skips the clause. A null restricoes is appended as "
                // " with nothing after it.
                if (restricoes != "")
                {
                    sql += " " + restricoes;
                }
                return sql;
            }
            catch (Exception)
            {
                // A null colunas makes string.Join throw while tableCompleta is false, and that
                // case ends here as null.
                return null;
            }

        }

        /// <summary>
        /// Maps each EtipoCarga value to its SQL. Most cases pair a column list from Utilities with
        /// a table name for MontarSelect. Produtos, produto_promo and Garcons are written out in
        /// full. A value with no case returns the initial empty string, not null.
        /// </summary>
        public string TipoCarga(EtipoCarga etipoCarga, string filial)
        {
            try
            {
                string sql = "";
                String[] colunas = { };
                string table = "";
                switch (etipoCarga)
                {
                    case EtipoCarga.Clientes:
                        colunas = Utilities.colunasCg1;
                        table = "cg1";
                        // The LIKE pattern matches any cg1_empresa that contains the filial text,
                        // and only rows with cg1_ativo2 = 1 are returned.
                        sql = MontarSelect(table, colunas, "where cg1_empresa like " + "'%" + filial + "%' and cg1_ativo2 = 1");
                        break;
                    case EtipoCarga.St_grupoproduto:
                        colunas = Utilities.colunasSt_grupoproduto;
                        table = "st_grupoproduto";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.es1_grupo:
                        colunas = Utilities.colunasEs1_grupo;
                        table = "es1_grupo";
                        // Groups belonging to the filial are returned together with those stored
                        // under company code 999.
                        sql = MontarSelect(table, colunas, "where es1_empresa = " + "'" + filial + "'" + " or es1_empresa = 999");
                        break;
                    case EtipoCarga.st_familia:
                        colunas = Utilities.st_familia;
                        table = "st_familia";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.st_setorrestaurante:
                        colunas = Utilities.st_setorrestaurante;
                        table = "st_setorrestaurante";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.st_departamento:
                        colunas = Utilities.st_departamento;
                        table = "st_departamento";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.st_secao:
                        colunas = Utilities.st_secao;
                        table = "st_secao";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.icms:
                        colunas = Utilities.icms;
                        table = "icms";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.st_um:
                        colunas = Utilities.st_um;
                        table = "st_um";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.Produtos:
                        // The barcode is left-padded with zeros to 14 characters, and the
                        // complement is cut to its first 24 characters. Prices are cast to text.
                        sql = "SELECT es1.es1_SetorRestaurante, es1.es1_cod, Lpad(es1a.es1_codbarra,14,'0'), es1p.es1_desc,Mid(es1p.es1_compl, 1, 24), es1.es1_tributacao, Cast(es1.es1_prvarejo as Char), ";
                        sql += "Cast(es1.es1_prcompra as Char), Cast(es1.es1_prcusto as Char), es1p.es1_familia, es1p.es1_departamento,es1p.es1_secao, es1.es1_um, IFNULL(es1.es1_pesavel, 0), ";
                        // A product counts as active only when both its es1a row and its es1 row
                        // are active. Otherwise the column is 0.
                        sql += "IF(es1a.es1a_ativo = 1 AND es1.es1_ativo = 1, 1, 0) as es1_ativo, ";
                        sql += "es1.es1_observacao, es1.es1_pdv, es1.es1_multip, es1.es1_classeabc";
                        // Both joins are inner joins, so a product with no es1a or no es1p row
                        // does not appear.
                        sql += " FROM es1 INNER JOIN es1a ON es1a.es1_cod = es1.es1_cod INNER JOIN es1p ON es1p.es1_cod = es1.es1_cod ";
                        // Limited to the filial's products flagged for es1_pdv = '1', ordered by
                        // product code.
                        sql = sql + "WHERE es1.es1_empresa = " + "'" + filial + "' AND es1.es1_pdv = " + "'1' ORDER BY es1.es1_cod";
                        break;
                    case EtipoCarga.produto_promo:
                        // Null dates come back as the text '0000-00-00', so every date column is a
                        // string.
                        sql = "SELECT es1_cod, es1_num, es1_empresa, IFNULL(Cast(es1_dtini AS CHAR), '0000-00-00'), IFNULL(Cast(es1_dtfim AS CHAR), '0000-00-00'), es1_valor, es1_desconto,IFNULL(Cast(dtcad AS CHAR), '0000-00-00'), tipo, nomepromocao ";
                        // Only promotions whose date range includes today and whose
                        // cod_finalizadora is 0 are returned. The left join keeps rows that have
                        // no matching st_tipopromocao entry.
                        sql += "FROM es1b LEFT JOIN st_tipopromocao st ON st.tab_cod = es1b.tipo WHERE es1b.cod_finalizadora = 0 AND CURRENT_DATE BETWEEN es1_dtini AND es1_dtfim AND ";
                        // Type 0 promotions always pass. Type 1002 passes only when its
                        // st_tipopromocao row has aplica_tppromocao = 1. Results are sorted by
                        // start date.
                        sql = sql + "es1_empresa = " + "'" + filial + "' AND es1b.es1b_ativo = 1 AND (es1b.tipo = 0 OR (es1b.tipo = 1002 AND st.aplica_tppromocao = 1)) ORDER BY es1_dtini ASC";
                        break;
                    case EtipoCarga.st_motivocancelamentopdv:
                        colunas = Utilities.st_motivocancelamentopdv;
                        table = "st_motivocancelamentopdv";
                        sql = MontarSelect(table, colunas, "");
                        break;
                    case EtipoCarga.Garcons:
                        sql = "SELECT c.cgv_cod, c.cgv_nome, c.ativo, c.cgv_end, c.cgv_bairro, c.cgv_cidade, c.cgv_uf, c.cgv_cep, c.cgv_tel, c.cgv_obs, c.comissao, e.excluir, ";
                        // The filial is compared unquoted here, and company 999 is included. Both
                        // empresa columns are aliased so that the two tables' values stay apart in
                        // the result.
                        sql = sql + "e.cgv_empresa AS expempresa, c.cgv_empresa AS cadempresa FROM cgv c, cgv_exportacao e WHERE (c.cgv_empresa = " + filial + " OR c.cgv_empresa = 999) ";
                        // This WHERE condition is the join between cgv and cgv_exportacao, which
                        // are listed with a comma in FROM.
                        sql += "AND c.cgv_cod=e.cgv_cod";
                        break;
                    case EtipoCarga.st_observacoes:
                        colunas = Utilities.st_observacoes;
                        table = "st_observacoes";
                        sql = MontarSelect(table, colunas, "");
                        break;
                }
                return sql;
            }
            catch (Exception)
            {
                return null;
            }
        }
        #region Data Ultima exportacao

        /// <summary>
        /// Returns every carga_sgr row stored for the company found from the CNPJ, using the same
        /// lookup as CargasSgrApi.
        /// </summary>
        public async Task<DataSet> DataUltExportacao(string cnpj = "1")
        {
            DataSet dataSet = new DataSet();
            string filial = DBHelper.LerNome("empresa", "emp_cgc = '" + LiteralSql(cnpj) + "'", "emp_codigo", "N", "", "");
            try
            {
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.SqlServer))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader("SELECT * from carga_sgr where empresa = " + "'" + filial + "'", connection))
                    {
                        DataTable table = new DataTable();
                        // DataTable.Load derives the columns from the reader's schema.
                        table.Load(reader);
                        dataSet.Tables.Add(table);
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao retornar data da última exportação de carga Sgr: " + ex.Message + " StackTrace: " + ex.StackTrace, "CargasSgrApiRepository", "DataUltExportacao");
                throw;
            }

            return dataSet;
        }

        #endregion

        /// <summary>
        /// Doubles backslashes and single quotes, so "a'b" becomes "a''b", and turns null into an
        /// empty string before the value is placed between quotes.
        /// </summary>
        private static string LiteralSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
