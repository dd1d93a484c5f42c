/*
 * Maps a model object onto a MySQL table by building SQL text from lists of name, value and type
 * fields, and also offers static helpers that run queries, check the schema and convert objects to
 * and from JSON. Salvar inserts when Id is zero. Otherwise it runs an update that writes either
 * every field in campos or only the fields whose value differs from the row previously loaded into
 * camposCorrentes. Every value is turned into a SQL literal by ValorFormatado according to the
 * field's TipoDado. TabelaExiste and the private save paths reuse a caller's connection when it is
 * open and otherwise open their own, closing it afterwards only when the caller passed none.
 */
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace EvneNex.Model
{
    /// <summary>
    /// Classe base para os modelos. Quando for criar algum modelo, utilizar esta classe como base.
    /// </summary>
    [Serializable]
    [DataContract]
    public class BaseModel
    {

        #region PROPRIEDADES

        /// <summary>
        /// Values to be written, filled by the derived model before Salvar. Incluir skips entries
        /// whose Valor is null, while AtualizarCampos writes every entry.
        /// </summary>
        public List<Campo> campos = new List<Campo>();
        /// <summary>
        /// Snapshot of the stored row, filled by AlimentaValoresCorrentes. Atualizar writes a field
        /// of campos only if an entry with the same Nome exists here and holds a different value.
        /// </summary>
        public List<Campo> camposCorrentes = new List<Campo>();
        /// <summary>
        /// Zero sends Salvar down the insert path. Any other value is used in the default where
        /// clause as NomeCampoId = Id.
        /// </summary>
        public long Id { get; set; }
        public string NomeTabela { get; set; }
        public string NomeCampoId { get; set; }
        /// <summary>
        /// When true, a successful Incluir returns the generated key read back from the same
        /// connection; when false, Incluir returns 0.
        /// </summary>
        public bool IdAutoIncrement { get; set; }
        #endregion PROPRIEDADES

        #region METODOS

        /// <summary>
        /// Counts the matching rows in information_schema.tables for the configured schema name. A
        /// null table name is escaped as an empty string and therefore yields false.
        /// </summary>
        public static bool TabelaExiste(string nomeTabela, IDbConnection conexao_ = null)
        {
            IDbConnection pCon = conexao_;
            // A missing or not-yet-open connection is replaced by a new one, so the query below
            // always runs on an open connection.
            if (pCon == null || pCon.State != ConnectionState.Open)
            {
                pCon = DBHelper.ConexaoBD(BancoConexao.velrivel);
            }
            try
            {
                // coalesce keeps the scalar non-null, so Convert.ToInt64 always receives a number.
                var sb = new System.Text.StringBuilder("select coalesce(count(*),0) from information_schema.tables");
                sb.Append(" where table_schema = '" + Repositorio.Ini.NomeBanco + "'");
                sb.Append(" and table_name = '" + MySqlHelper.EscapeString(nomeTabela ?? "") + "'");
                using (IDbCommand dbComando = pCon.CreateCommand())
                {
                    dbComando.CommandText = sb.ToString();
                    dbComando.Connection = pCon;
                    return Convert.ToInt64(dbComando.ExecuteScalar()) != 0;
                }
            }
            finally
            {
                // Only a connection opened by this method is closed; a connection supplied by the
                // caller stays under the caller's control.
                if (conexao_ == null)
                {
                    DBHelper.FecharConexao(ref pCon);
                }
            }
        }

        /// <summary>
        /// Método para salvar baseado nos campos do modelo. Para usar este método, fazer um override, implementando a alimentação da lista campos.
        /// </summary>
        /// <returns></returns>
        protected long Salvar(IDbConnection connection = null)
        {
            // Saves the current instance with per-field change checking, a plain insert rather
            // than REPLACE, and the given connection or a new one.
            return Salvar(this, "", true, false, connection);
        }

        protected long Salvar(BaseModel modelo, bool BReplece = false, IDbConnection _conexao = null)
        {
            try
            {
                return Salvar(modelo, "", true, BReplece, _conexao);
            }
            catch (Exception)
            {
                throw;
            }
        }

        protected long Salvar(BaseModel modelo)
        {
            // Resolves to the five-parameter overload with bReplece false and no connection, so
            // the save runs on a connection of its own.
            return Salvar(modelo, "", true);
        }


        /// <summary>
        /// Método para salvar baseado nas campos do modelo.
        /// </summary>
        /// <param name="modelo">Modelo que será feita a ação</param>
        /// <param name="condicao">Condicional para where</param>
        /// <param name="bVerificaCampos">Indica se o método deve verificar campo a campo se o valor foi alterado ou gerar uma atualização para todos os campos do modelo.</param>
        /// <param name="bReplece">Gerar query com Replace</param>
        /// <param name="connection">Conexão com o BD</param>
        /// <returns>Id do registro afetado</returns>
        protected long Salvar(BaseModel modelo, string condicao, bool bVerificaCampos = true, bool bReplece = false, IDbConnection connection = null)
        {
            try
            {
                // Id zero means the row does not exist yet. For an update, bVerificaCampos chooses
                // between writing only changed fields (Atualizar) and writing all fields
                // (AtualizarCampos).
                if (modelo.Id == 0)
                {
                    return modelo.Incluir(bReplece, connection);
                }
                if (bVerificaCampos)
                {
                    return modelo.Atualizar(condicao, connection);
                }
                return modelo.AtualizarCampos(condicao, connection);
            }
            catch (Exception ex)
            {
                string StackTrace = "";
                try
                {
                    // The trace is taken here, inside the catch block, so it records the calls
                    // that led into Salvar rather than the frames where the exception was raised.
                    var stackTrace = new StackTrace();
                    StackFrame[] stackFrames = stackTrace.GetFrames();
                    int i = 0;
                    foreach (StackFrame stackFrame in stackFrames)
                    {
                        StackTrace += "\n >> : " + stackFrame.GetMethod();
                        i++;
                        // At most 15 frames are appended, which keeps the log line bounded.
                        if (i >= 15) { break; }
                    }
                }
                catch (Exception) { StackTrace += " error"; }
                Util.CriarLog("Erro: " + ex.Message + " / ErrorStack: " + ex.StackTrace + "\n/ BackStack: " + StackTrace, "BaseModel", "Salvar");
                // The exception is rethrown after logging, so callers still see the failure.
                throw;
            }
        }

        /// <summary>
        /// Excluir registro do modelo. 
        /// </summary>
        /// <returns></returns>
        public bool Excluir()
        {
            try
            {
                // Runs on a fresh connection through ExecutaQuery(string); any failure is logged
                // and reported as false instead of being thrown.
                return ExecutaQuery(string.Format("delete from {0} where {1} = {2}", NomeTabela, NomeCampoId, Id));
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha ao excluir: " + ex.Message + "/ " + ex.StackTrace, "Restricoes", "Excluir");
                return false;
            }
        }

        /// <summary>
        /// Método para inclusão de registros no banco de dados.
        /// </summary>
        /// <returns>O Id do registro incluido</returns>
        private long Incluir(bool BReplace, IDbConnection conexao_)
        {
            IDbConnection pCon = conexao_;
            if (pCon == null || pCon.State != ConnectionState.Open)
            {
                pCon = DBHelper.ConexaoBD(BancoConexao.velrivel);
            }
            string query = "";
            try
            {
                // With BReplace set, the statement is a MySQL REPLACE, which deletes an existing
                // row with the same unique key before inserting the new one.
                if (!BReplace)
                {
                    query += string.Format("insert into {0} (", NomeTabela);
                }
                else
                {
                    query += string.Format("REPLACE into {0} (", NomeTabela);
                }
                string campos = "";
                string valores = "";

                bool executa;
                foreach (Campo campo in this.campos)
                {
                    // Fields with a null value are left out entirely, so the column takes its
                    // database default.
                    if (campo.Valor != null)
                    {
                        // A comma follows each included field except the last field of the list.
                        // If that last field is null, the previous field keeps a trailing comma,
                        // which the two trims below remove.
                        bool eh_ultimo = this.campos.IndexOf(campo) == this.campos.Count - 1;
                        campos += string.Format("{0}{1}", campo.Nome, eh_ultimo ? "" : ",");
                        valores += string.Format("{0}{1}", ValorFormatado(campo), eh_ultimo ? "" : ",");
                    }
                }
                if (campos.EndsWith(",")) campos = campos.Remove(campos.Length - 1);
                if (valores.EndsWith(",")) valores = valores.Remove(valores.Length - 1);
                query += string.Format("{0}) values ({1})", campos, valores);
                // The generated key is read on the same pCon because MySQL's last_insert_id() is
                // tracked per connection.
                executa = ExecutaQuery(query, pCon);
                if (IdAutoIncrement && executa)
                {
                    return RecuperaAutoIncrementID(pCon);
                }
                // Returned both when no auto-increment key is expected and when the insert reports
                // false.
                return 0;
            }
            catch (Exception ex)
            {
                clsGeralBM.CriarLog("Erro ao Incluir registro: " + ex.Message + " - sql = " + query, "BaseModel", "Incluir");
                throw;
            }
            finally
            {
                if (conexao_ == null)
                {
                    DBHelper.FecharConexao(ref pCon);
                }
            }
        }

        /// <summary>
        /// Método para atualização de registros no banco de dados.
        /// </summary>
        /// <param name="condicao">A condição para atualziar o(s) registro(s).</param>
        /// <returns>O Id do registro alterado</returns>
        private long Atualizar(string condicao, IDbConnection conexao_ = null)
        {
            IDbConnection pCon = conexao_;
            if (pCon == null || pCon.State != ConnectionState.Open)
            {
                pCon = DBHelper.ConexaoBD(BancoConexao.velrivel);
            }
            string query = "";
            string set = "";
            try
            {
                query += string.Format("update {0} set ", NomeTabela);
                // For each field, this searches camposCorrentes for an entry with the same name. A
                // field with no current entry is never added to the SET list.
                foreach (Campo campo in this.campos)
                {
                    foreach (Campo campoCorrente in camposCorrentes)
                    {
                        // Example: current qtd holds 2 as Int32 and campos has qtd = 3L, so
                        // ValoresIguais compares 2 and 3 as Int64, "qtd=3," is added, and the
                        // statement becomes "update t set qtd=3 where id = 7".
                        if (campoCorrente.Nome == campo.Nome && !ValoresIguais(campoCorrente, campo))
                        {
                            set += string.Format("{0}={1},", campo.Nome, ValorFormatado(campo));
                            break;
                        }
                    }
                }
                if (!string.IsNullOrEmpty(set))
                {
                    if (set.EndsWith(",")) set = set.Substring(0, set.Length - 1);
                    // condicao must not be null, since Trim is called on it. A blank condition
                    // falls back to matching this row's id.
                    if (string.IsNullOrEmpty(condicao.Trim()))
                    {
                        condicao = string.Format("{0} = {1}", NomeCampoId, Id);
                    }
                    query += string.Format("{0} where {1}", set, condicao);
                    ExecutaQuery(query, pCon);
                }
                else
                {
                    // Nothing has changed, so no statement is sent and 0 tells the caller that no
                    // update was made.
                    return 0;
                }
            }
            catch (Exception ex)
            {
                clsGeralBM.CriarLog("Erro ao Atualizar registro: " + ex.Message + " - sql = " + query, "BaseModel", "Atualizar");
                throw;
            }
            finally
            {
                if (conexao_ == null)
                {
                    DBHelper.FecharConexao(ref pCon);
                }
            }
            // Returns Id even when a custom condicao updated other rows.
            return Id;
        }

        /// <summary>
        /// Writes every entry of campos, without comparing against camposCorrentes. Otherwise it
        /// builds the where clause and handles the connection the same way as Atualizar.
        /// </summary>
        private long AtualizarCampos(string condicao, IDbConnection conexao_ = null)
        {
            IDbConnection pCon = conexao_;
            if (pCon == null || pCon.State != ConnectionState.Open)
            {
                pCon = DBHelper.ConexaoBD(BancoConexao.velrivel);
            }
            string query = "";
            string set = "";
            try
            {
                query += string.Format("update {0} set ", NomeTabela);
                foreach (Campo campo in this.campos)
                {
                    // Unlike Incluir, null values are not skipped here. Each one is rendered by
                    // ValorFormatado for its type, so a text field becomes ''.
                    set += string.Format("{0}={1},", campo.Nome, ValorFormatado(campo));
                }
                if (!string.IsNullOrEmpty(set))
                {
                    if (set.EndsWith(",")) set = set.Substring(0, set.Length - 1);
                    if (string.IsNullOrEmpty(condicao.Trim()))
                    {
                        condicao = string.Format("{0} = {1}", NomeCampoId, Id);
                    }
                    query += string.Format("{0} where {1}", set, condicao);
                    ExecutaQuery(query, pCon);
                }
                else
                {
                    // Reached only when campos is empty.
                    return 0;
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                clsGeralBM.CriarLog("Erro ao AtualizarCampos registro: " + ex.Message + " - sql = " + query, "BaseModel", "AtualizarCampos");
                throw;
            }
            finally
            {
                if (conexao_ == null)
                {
                    DBHelper.FecharConexao(ref pCon);
                }
            }
            return Id;
        }

        /// <summary>
        /// Copies every column of the reader's current row into camposCorrentes, so the reader must
        /// already be positioned on a row. Entries are appended, so calling this twice leaves
        /// duplicate names in the list.
        /// </summary>
        protected void AlimentaValoresCorrentes(IDataReader reader)
        {
            try
            {
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    Campo campo = new Campo
                    {
                        Nome = reader.GetName(i),
                        Valor = reader.IsDBNull(i) ? null : reader.GetValue(i)
                    };
                    string nomeTipoDadoCampo = reader.GetFieldType(i).Name;
                    // Every integer width is mapped to "Integer", which makes ValoresIguais
                    // compare these columns as Int64. Other columns keep their .NET type name,
                    // such as "Decimal", "DateTime" or "String".
                    if (nomeTipoDadoCampo == "Int16" || nomeTipoDadoCampo == "Int32" || nomeTipoDadoCampo == "Int64")
                    {
                        campo.TipoDado = "Integer";
                    }
                    else
                    {
                        campo.TipoDado = reader.GetFieldType(i).Name;
                    }
                    camposCorrentes.Add(campo);
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed, which can leave camposCorrentes partly filled.
                Util.CriarLog("Falha em AlimentaValores: " + ex.Message + "/ " + ex.StackTrace, "BaseModel", "AlimentaValores");
            }
        }

        /// <summary>
        /// Renders a field as a SQL literal. Integer and Decimal values, and the raw "null" type,
        /// are written unquoted. Date and DateTime values are formatted and quoted. Any other type,
        /// including String, is escaped and quoted.
        /// </summary>
        public static string ValorFormatado(Campo campo)
        {
            string valorFormatado = "";
            try
            {
                switch (campo.TipoDado)
                {
                    case TipoDadoCampo.Inteiro:
                        // Written unquoted; for example, 42 becomes 42.
                        valorFormatado = Convert.ToString(campo.Valor);
                        break;
                    case TipoDadoCampo.Data:
                        object valorData = campo.Valor;
                        // Keeps only the date part, in the form yyyy-MM-dd.
                        valorFormatado = string.Format("{0:yyyy-MM-dd}", valorData);
                        valorFormatado = string.Format("'{0}'", valorFormatado);
                        break;
                    case TipoDadoCampo.DataHora:
                        valorFormatado = string.Format("{0:yyyy-MM-dd HH:mm:ss}", campo.Valor);
                        valorFormatado = string.Format("'{0}'", valorFormatado);
                        break;
                    case TipoDadoCampo.Decimal:
                        // Group dots are removed and the decimal comma becomes a dot. For example,
                        // the text "1.234,56" becomes 1234.56.
                        valorFormatado = campo.Valor.ToString().Replace(".", "").Replace(",", ".");
                        break;
                    case TipoDadoCampo.SemFormatacao:
                        // Writes the value exactly as ToString produces it, with no quotes or
                        // escaping. Valor must not be null here.
                        valorFormatado = campo.Valor.ToString();
                        break;
                    default:
                        // Convert.ToString turns null into an empty string, so a null text value
                        // is written as ''.
                        valorFormatado = string.Format("'{0}'", MySqlHelper.EscapeString(Convert.ToString(campo.Valor)));
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
            return valorFormatado;
        }

        /// <summary>
        /// The type of c1, the stored value from camposCorrentes, decides how both values are
        /// converted. For example, Int32 5 and Int64 5 compare as equal under "Integer".
        /// </summary>
        private bool ValoresIguais(Campo c1, Campo c2)
        {
            try
            {
                switch (c1.TipoDado)
                {
                    case "Integer":
                        return Convert.ToInt64(c1.Valor) == Convert.ToInt64(c2.Valor);
                    case "Decimal":
                        return Convert.ToDecimal(c1.Valor) == Convert.ToDecimal(c2.Valor);
                    case "Date":
                    case "DateTime":
                        return Convert.ToDateTime(c1.Valor) == Convert.ToDateTime(c2.Valor);
                    // The fallback compares text forms, and a null value becomes an empty string.
                    default: return Convert.ToString(c1.Valor) == Convert.ToString(c2.Valor);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Método para montar querys a partir de parametros
        /// </summary>
        /// <param name="parametros"></param>
        /// <returns></returns>
        public static string MontarCriterioPorParametros(List<ParametroBusca> parametros)
        {
            // Joins the parameters with "and", using "=" when Operador is null. Valor is inserted
            // verbatim, so text values must already carry their own quotes. Example: (idade, ">",
            // 18) followed by (nome, null, 'x') gives "  idade > 18 and nome = 'x'". An empty list
            // gives "".
            string criterio = "";
            try
            {
                foreach (ParametroBusca parametro in parametros)
                {
                    string conector = string.IsNullOrEmpty(criterio) ? "" : "and";
                    string operador = parametro.Operador == null ? "=" : parametro.Operador;
                    criterio += string.Format(" {0} {1} {2} {3}", conector, parametro.Nome, operador, parametro.Valor);
                }
            }
            catch (Exception)
            {
                throw;
            }
            return criterio;
        }

        private long RecuperaAutoIncrementID(IDbConnection conexao)
        {
            try
            {
                // This must run on the connection that performed the insert, because
                // last_insert_id() is scoped to the connection.
                using (var leitor = DBHelper.RecuperaReader("select last_insert_id() as last_id", conexao))
                {
                    if (leitor.Read())
                    {
                        return leitor.GetInt64(leitor.GetOrdinal("last_id"));
                    }
                }
                // Reached when the reader returns no row.
                return 0;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Executa o comando sql
        /// </summary>
        /// <param name="query">comando sql</param>
        /// <returns></returns>
        public static bool ExecutaQuery(string query, bool PermitirUsoVariaveis, bool IgnoreErro = false)
        {
            try
            {
                // Opens and disposes its own connection for the single statement.
                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    ExecutaQuery(query, cn, IgnoreErro);
                }
            }
            catch (Exception)
            {
                // When IgnoreErro is set, failures, including failures to connect, are swallowed
                // and the method still reports true.
                if (!IgnoreErro)
                {
                    throw;
                }
            }
            // Returns true every time it returns normally; failures show up only as exceptions.
            return true;
        }

        /// <summary>
        /// Executa o comando sql
        /// </summary>
        /// <param name="query">comando sql</param>
        /// <returns></returns>
        public static bool ExecutaQuery(string query)
        {
            try
            {
                using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    ExecutaQuery(query, cn);
                }
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        /// <summary>
        /// Método para execução de querys.
        /// </summary>
        /// <param name="query">O comando que será executado.</param>
        /// <param name="conexao_">Uma conexão ativa com o banco de dados.</param>
        /// <returns>Verdadeiro, sem ocorrencia de erros.</returns>
        public static bool ExecutaQuery(string query, IDbConnection conexao_, bool IgnoreErro = false)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL(query, conexao_, IgnoreErro);
            }
            catch (Exception ex)
            {
                if (!IgnoreErro)
                {
                    // An error whose message contains "yet support", raised by a statement that
                    // contains "create trigger", is treated as success instead of being rethrown.
                    if (DBHelper.ExisteTextoString(ex.Message, "yet support") && query.ToLower().IndexOf("create trigger") > -1)
                    {
                        return true;
                    }
                    throw;
                }
            }
            return true;
        }
        /// <summary>
        /// Método para execução de querys.
        /// </summary>
        /// <param name="query">O comando a ser executado.</param>
        /// <returns>Um DataTable com o resultado da execução da query.</returns>
        public static DataTable ExecutaQueryDT(string query)
        {
            // On failure, the error is logged and the empty or partly filled table is returned.
            // Callers therefore cannot tell a failure apart from a query that returned no rows.
            DataTable dataTemp = new DataTable();
            try
            {
                using (MySqlConnection cn = (MySqlConnection)DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (MySqlCommand cmd = new MySqlCommand(query, cn))
                    {
                        using (MySqlDataAdapter adaptador = new MySqlDataAdapter(cmd))
                        {
                            adaptador.Fill(dataTemp);
                            return dataTemp;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha em ExecutaQueryDT: " + ex.Message + "/ SQL: " + query, "BaseModel", "ExecutaQueryDT");
                return dataTemp;
            }
        }

        /// <summary>
        /// Método para execução de querys.
        /// </summary>
        /// <param name="query">O comando a ser executado.</param>
        /// <param name="conexao_">Uma conexao já aberta.</param>
        /// <returns>Um DataTable com o resultado da execução da query.</returns>
        public static DataTable ExecutaQueryDT(string query, IDbConnection conexao_)
        {
            DataTable dataTemp = new DataTable();
            try
            {
                // Runs on the caller's connection. The command is cast to MySqlCommand, so the
                // connection must be a MySQL connection.
                using (IDbCommand comando = conexao_.CreateCommand())
                {
                    comando.CommandText = query;
                    using (MySqlDataAdapter adaptador = new MySqlDataAdapter((MySqlCommand)comando))
                    {
                        adaptador.Fill(dataTemp);
                    }
                }
                return dataTemp;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha em ExecutaQueryDT: " + ex.Message + "/ SQL: " + query, "BaseModel", "ExecutaQueryDT");
                return dataTemp;
            }
            finally
            {
                if (conexao_ == null)
                {
                    DBHelper.FecharConexao(ref conexao_);
                }
            }
        }

        /// <summary>
        /// Método para execução de querys.
        /// </summary>
        /// <param name="query">O comando a ser executado.</param>
        /// <returns>Um DataTable com o resultado da execução da query.</returns>
        public static DataTable ExecutaQueryDTerr(string query)
        {
            // Same as ExecutaQueryDT(string), except that the error is rethrown after logging
            // instead of being swallowed.
            DataTable dataTemp = new DataTable();
            try
            {
                using (MySqlConnection cn = (MySqlConnection)DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (MySqlCommand cmd = new MySqlCommand(query, cn))
                    {
                        using (MySqlDataAdapter adaptador = new MySqlDataAdapter(cmd))
                        {
                            adaptador.Fill(dataTemp);
                            return dataTemp;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha em ExecutaQueryDTerr: " + ex.Message + "/ SQL: " + query, "BaseModel", "ExecutaQueryDTerr");
                throw;
            }
        }

        /// <summary>
        /// Método para execução de querys.
        /// </summary>
        /// <param name="query">O comando a ser executado.</param>
        /// <returns>Um DataTable com o resultado da execução da query.</returns>
        public static DataTable ExecutaQueryDataTable(string query)
        {
            // Fills a table on its own connection. The error is logged and rethrown, so a failure
            // never comes back as an empty result.
            try
            {
                DataTable dataTable = new DataTable();
                using (MySqlConnection conexao = (MySqlConnection)DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (MySql.Data.MySqlClient.MySqlCommand comando = new MySql.Data.MySqlClient.MySqlCommand(query, conexao))
                    {
                        using (MySql.Data.MySqlClient.MySqlDataAdapter adapter = new MySql.Data.MySqlClient.MySqlDataAdapter(comando))
                        {
                            adapter.Fill(dataTable);
                        }
                    }
                }
                return dataTable;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha em ExecutaQueryDataTable: " + ex.Message + "/ SQL: " + query, "BaseModel", "ExecutaQueryDataTable");
                throw;
            }
        }
        /// <summary>
        /// Verifica se uma Coluna existe em uma tabela do banco de dados
        /// </summary>
        /// <param name="cNomeTabela">Nome da Tabela</param>
        /// <param name="cNomeCampo">Nome da Coluna a ser Pesquisada</param>
        /// <returns></returns>
        public static bool CampoExistente(string cNomeTabela, string cNomeCampo)
        {
            string cQuery;
            try
            {
                cQuery = "select ordinal_position from information_schema.columns where table_schema = '" + Repositorio.Ini.NomeBanco + "' and table_name = '" + MySqlHelper.EscapeString(cNomeTabela ?? "") + "' and column_name = '" + MySqlHelper.EscapeString(cNomeCampo ?? "") + "' limit 1";
                // ExecutaQueryDT swallows database errors, so a failed lookup returns false here
                // instead of throwing.
                return ExecutaQueryDT(cQuery).Rows.Count > 0;
            }
            catch (Exception ex)
            {
                Util.CriarLog("Falha em CampoExistente: " + ex.Message + "/ StackTrace: " + ex.StackTrace, "BaseModel", "ExecutaQueryDataTable");
                throw;
            }
        }

        public string ToJson()
        {
            try
            {

                // Serializes the runtime type of this instance, so members of the derived type
                // take part according to their data contract attributes.
                return ToJson(this);
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Serializar objeto em json
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static string ToJson(Object obj)
        {
            try
            {
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    new System.Runtime.Serialization.Json.DataContractJsonSerializer(obj.GetType()).WriteObject(memoryStream, obj);
                    // The stream is rewound after writing, so the reader starts at the first byte
                    // of the JSON.
                    memoryStream.Position = 0;
                    return new StreamReader(memoryStream).ReadToEnd();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        #region DESERIALIZAR JSON
        /**
         * FORMATO OBJETO:
         **Classe que está implementando**
         ObsEmissaoMaster obsEmissaoMaster = BaseModel.DeserializeJSon<ObsEmissaoMaster>(Json_retorno);
        */

        /// <summary>
        /// Deserealizar objeto do tipo Json
        /// </summary>
        public static T DeserializeJSon<T>(string jsonData)
        {
            try
            {

                System.Runtime.Serialization.Json.DataContractJsonSerializer serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(T));
                // The JSON text is encoded as UTF-8 before DataContractJsonSerializer reads it and
                // the result is cast to T. A null jsonData makes GetBytes throw.
                System.IO.MemoryStream memoryStream = new System.IO.MemoryStream(
                                 System.Text.Encoding.UTF8.GetBytes(jsonData));
                return (T)serializer.ReadObject(memoryStream);
            }
            catch (Exception)
            {
                throw;
            }

        }
        #endregion Deserializar Json

        #endregion METODOS
    }
}
