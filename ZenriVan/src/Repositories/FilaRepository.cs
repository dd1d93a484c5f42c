/*
 * Builds and manages MySQL queue tables whose columns come by reflection from the public
 * properties of T, plus four fixed nullable columns: request JSON, response JSON, an imediato flag
 * and a retry counter. CriarFila creates a table once per name and returns that name. The insert,
 * update, lookup, removal and retry-count methods then take the name as their first argument. Rows
 * are matched by equality of all searchable mapped columns. Writes use REPLACE INTO against a
 * unique index over all mapped columns, so writing the same key values overwrites the row. SQL
 * text is assembled from values formatted by PreparaValue.
 */
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using MySql.Data.MySqlClient;
using System.Collections.Generic;
using System;
using System.Reflection;
using System.Linq;
using EvneNex.Attributes;
using EvneNex.DB;
using System.Data;
using EvneNex;
using EvneNex.Services;
using System.ComponentModel.DataAnnotations.Schema;
using Newtonsoft.Json;
using ZenriVan.Models;

namespace ZenriVan.Repositories
{
    public class FilaRepository<T> : BaseRepository, IFilaRepository<T> where T : class
    {
        /// <summary>
        /// The field is static in a generic class, so each closed FilaRepository&lt;T&gt;,
        /// including subclasses over the same T, shares one list of table names created in this
        /// process. A name is added only after a successful CREATE and is removed by ApagarFila.
        /// </summary>
        public static readonly List<string> _filasCriadas = new List<string>();
        /// <summary>
        /// Mapped columns of T. Each entry carries its PropertyInfo, from which the search and
        /// insert builders read values.
        /// </summary>
        private readonly List<Campos> _campos = new List<Campos>();
        /// <summary>
        /// Extra columns with no property (Propriedade null). Their values come positionally from
        /// the valoresPadrao arguments, in this order: json_envio, json_resposta, imediato,
        /// tentativas.
        /// </summary>
        protected readonly IReadOnlyList<Campos> _camposPadrao = new List<Campos>() { new Campos(null, "json_envio", "MEDIUMTEXT"), new Campos(null, "json_resposta", "MEDIUMTEXT"), new Campos(null, "imediato", "SMALLINT"), new Campos(null, "tentativas", "INT") };

        public FilaRepository()
        {
            CarregaCampos();
        }
        /// <summary>
        /// Takes every public property without NotMapped. The column name is ColumnAttribute.Name
        /// or the lowercased property name; the type is ColumnAttribute.TypeName or one derived
        /// from the CLR type. For example, a decimal Total with no attributes becomes column total
        /// DECIMAL(16,4).
        /// </summary>
        private void CarregaCampos()
        {
            _campos.Clear();
            foreach (var x in typeof(T).GetProperties()
                .Where(x => x.GetCustomAttribute<NotMappedAttribute>() == null))
            {
                ColumnAttribute colunaInfo = x.GetCustomAttributes(false).Where(x => x.GetType() == typeof(ColumnAttribute)).FirstOrDefault() as ColumnAttribute;
                var nome = colunaInfo?.Name ?? x.Name.ToLower();
                var tipo = colunaInfo?.TypeName ?? GerarTipoColunaMysql(x.PropertyType);
                _campos.Add(new Campos(x, nome, tipo));
            }
        }

        /// <summary>
        /// Matches on Type.Name, so only the five listed types are recognized. Anything else,
        /// including string and Nullable&lt;int&gt; (named Nullable`1), becomes VARCHAR(100).
        /// </summary>
        private string GerarTipoColunaMysql(Type propType)
        {
            return propType.Name switch
            {
                nameof(Int64) => "BIGINT",
                nameof(Int32) => "INT",
                nameof(Decimal) => "DECIMAL(16,4)",
                nameof(DateTime) => "DATETIME",
                nameof(Boolean) => "SMALLINT(1)",
                _ => "VARCHAR(100)",
            };
        }

        /// <summary>
        /// Nothing runs when the name is already in _filasCriadas. Otherwise the table is created
        /// with IF NOT EXISTS, so an existing table is kept as it is.
        /// </summary>
        public string CriarFila(TipoFila tipoFila, TipoIntegracao integracao, string prefixo)
        {
            var nomeFila = NomeFila(tipoFila, integracao, prefixo);
            if (!_filasCriadas.Contains(nomeFila))
            {
                string exec = $"CREATE TABLE IF NOT EXISTS `{nomeFila}` (";
                string primaryKey = $"PRIMARY KEY (`id`)";
                string uniqueIndex = $"UNIQUE INDEX `uq_{nomeFila}` (";
                exec += @$"`id` INT(11) NOT NULL AUTO_INCREMENT, ";
                // Mapped columns are NOT NULL, and all of them together form the unique index
                // uq_<name>. For example, properties Loja (int) and Coupon (string) yield `loja`
                // INT NOT NULL, `coupon` VARCHAR(100) NOT NULL and UNIQUE INDEX `uq_<name>`
                // (`loja`, `coupon`).
                foreach (var x in _campos)
                {
                    uniqueIndex += @$"`{x.Nome}`, ";
                    exec += @$"`{x.Nome}` {x.Tipo} NOT NULL, ";
                }
                foreach (var x in _camposPadrao)
                {
                    exec += @$"`{x.Nome}` {x.Tipo} NULL, ";
                }
                // Drops the trailing comma and space left after the last column before the index
                // parenthesis is closed.
                uniqueIndex = uniqueIndex.Remove(uniqueIndex.Length - 2);
                exec += $@"{uniqueIndex}),{primaryKey});";

                // The name is recorded only when the CREATE reports success, so a failed creation
                // is attempted again on the next call.
                if (DBHelper.ExecutaInstrucaoSQL(exec))
                {
                    _filasCriadas.Add(nomeFila);
                }

                // Runs on every call that finds the name unrecorded, even after a failed CREATE.
                // It adds tentativas as NOT NULL DEFAULT 0; if that call throws, it modifies the
                // column to default to 0, and any failure of the second statement is ignored.
                try
                {
                    DBHelper.ExecutaInstrucaoSQL($"ALTER TABLE {nomeFila} add tentativas int not null default 0");
                }
                catch (Exception ex)
                {
                    try
                    {
                        DBHelper.ExecutaInstrucaoSQL($"ALTER TABLE {nomeFila} MODIFY COLUMN tentativas INT DEFAULT 0");
                    }
                    catch (Exception)
                    {
                    }
                    
                }
            }
            return nomeFila;
        }

        /// <summary>
        /// Fixed retry limit of 20, the same for every queue.
        /// </summary>
        public int LimiteTentativasEnvio()
        {
            return 20;
        }

        /// <summary>
        /// Assumes the queue has cupom, caixa and data columns. With no matching row, ExecuteScalar
        /// returns null and the int cast throws. That case, like any other error, yields 0.
        /// </summary>
        public int QuantidadeTentativas(string nomeFila, int cupom, int caixa, DateTime data)
        {
            string query = $"select tentativas from {nomeFila} where cupom = {cupom} and caixa = {caixa} and data = '{data:yyyy-MM-dd}'";
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
                {
                    using (var command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        return (int)command.ExecuteScalar();
                    }
                }
            }
            catch (Exception ex)
            {
                return 0;
            }
        }

        /// <summary>
        /// Returns true whenever the UPDATE does not throw, even if no row matched, and false only
        /// on an exception.
        /// </summary>
        public bool AumentarTentativas(string nomeFila, int cupom, int caixa, DateTime data)
        {
            string query = $"update {nomeFila} set tentativas = (tentativas + 1)  where cupom = {cupom} and caixa = {caixa} and data = '{data:yyyy-MM-dd}'";
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
                {
                    DBHelper.ExecutaInstrucaoSQL(query, false, conexao);
                }
                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// ExecuteScalar yields the first column of the first matching row, or null when nothing
        /// matches. The result is therefore true when some row has all searchable columns equal to
        /// those of dados.
        /// </summary>
        public bool ContemItem(string nomeFila, T dados)
        {
            DadosBuscaCampos(dados, out string where);
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
            {
                using (var command = conexao.CreateCommand())
                {
                    command.CommandText = $@"select * from {nomeFila} where {where}";
                    return (command.ExecuteScalar()) != null;
                }
            }
        }

        /// <summary>
        /// The REPLACE replaces any row with the same values in the unique-index columns. The
        /// method then returns the table's largest id, read on the same connection.
        /// </summary>
        public int InserirItemFila(string nomeFila, T dados)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
            {
                using (var command = conexao.CreateCommand())
                {
                    command.CommandText = QueryInserirItem(dados, nomeFila);
                    command.ExecuteNonQuery();
                    command.CommandText = $"select max(id) from {nomeFila}";
                    return (int)command.ExecuteScalar();
                }
            }
        }

        /// <summary>
        /// Also fills the four default columns with jsonEnvio, jsonResposta, 0 for imediato and 0
        /// for tentativas. Rewriting an existing item this way therefore resets its retry count.
        /// </summary>
        public int InserirItemFila(string nomeFila, T dados, string jsonEnvio, string jsonResposta)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
            {
                using (var command = conexao.CreateCommand())
                {
                    command.CommandText = QueryInserirItemComErro(nomeFila, dados, jsonEnvio, jsonResposta);
                    command.ExecuteNonQuery();
                    command.CommandText = $"select max(id) from {nomeFila}";
                    return (int)command.ExecuteScalar();
                }
            }
        }

        public bool AtualizarItemFila(string nomeFila, T dados, string jsonEnvio, string jsonResposta)
        {
            DadosBuscaCampos(dados, out string where);
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
            {
                using (var command = conexao.CreateCommand())
                {
                    command.CommandText = $@"update {nomeFila} set";
                    if (jsonEnvio != null)
                    {
                        command.CommandText += $@" json_envio = @jsonEnvio";
                        var parametroEnvio = command.CreateParameter();
                        parametroEnvio.ParameterName = "@jsonEnvio";
                        parametroEnvio.Value = jsonEnvio;
                        command.Parameters.Add(parametroEnvio);
                    }
                    if (jsonEnvio != null && jsonResposta != null)
                        command.CommandText += $@",";
                    if (jsonResposta != null)
                    {
                        command.CommandText += $@" json_resposta = @jsonResposta";
                        var parametroResposta = command.CreateParameter();
                        parametroResposta.ParameterName = "@jsonResposta";
                        parametroResposta.Value = jsonResposta;
                        command.Parameters.Add(parametroResposta);
                    }

                    command.CommandText += $@" where {where}";
                    return (command.ExecuteNonQuery()) > 0;
                }
            }
        }

        /// <summary>
        /// Deletes every row whose searchable columns equal those of dados.
        /// </summary>
        public void RemoverItemFila(string nomeFila, T dados)
        {
            DBHelper.ExecutaInstrucaoSQL(QueryRemoverItemComErro(nomeFila, dados));
        }

        /// <summary>
        /// Returns the name without creating the table or touching _filasCriadas.
        /// </summary>
        public string RecuperaFila(TipoFila tipo, TipoIntegracao integracao, string prefixo)
        {
            return NomeFila(tipo, integracao, prefixo);
        }

        #region Métodos Aux

        private string QueryInserirItemComErro(string fila, T dados, string jsonEnvio, string jsonResposta)
        {
            DadosInsercaoCampos(dados, out string insert, out string values, jsonEnvio, jsonResposta, 0, 0);
            return $@"replace into {fila} {insert} values {values} ";
        }

        private string QueryAtualizarItemComErro(string fila, T dados, string jsonEnvio, string jsonResposta)
        {
            DadosInsercaoCampos(dados, out string insert, out string values, jsonEnvio, jsonResposta, 0, 0);
            return $@"replace into {fila} {insert} values {values} ";
        }

        private string QueryRemoverItemComErro(string fila, T dados)
        {
            DadosBuscaCampos(dados, out string where);
            return $@"delete from {fila} where {where} ";
        }

        private string QueryInserirItem(T dados, string fila)
        {
            DadosInsercaoCampos(dados, out string insert, out string values);

            return $@"replace into {fila} {insert} values {values}";

        }
        /// <summary>
        /// With no valoresPadrao, only mapped columns are written. Otherwise all four defaults
        /// follow and consume valoresPadrao in order, so fewer than four values raise an index
        /// error. That error, like any other, is rethrown as ArgumentException carrying only the
        /// message. For example, columns loja and coupon with (jsonEnvio, jsonResposta, 0, 0) give
        /// (loja,coupon,json_envio,json_resposta,imediato,tentativas) and values ending in ,0,0).
        /// </summary>
        private void DadosInsercaoCampos(T obj, out string insert, out string values, params object[] valoresPadrao)
        {
            try
            {
                int indice = 0;
                insert = "(";
                values = "(";
                var campos = valoresPadrao.Count() == 0 ? _campos : _campos.Concat(_camposPadrao);

                foreach (var campo in campos)
                {
                    insert += @$"{campo.Nome},";

                    if (campo.Propriedade is null)
                    {
                        values += @$"{PreparaValue(valoresPadrao[indice++], campo.Tipo, false)},";
                    }
                    else
                    {
                        values += @$"{PreparaValue(campo.Propriedade.GetValue(obj), campo.Tipo, campo.Propriedade.GetCustomAttribute<ForceIntAttribute>() != null)},";
                    }

                }
                insert = insert.Remove(insert.Length - 1) + ")";
                values = values.Remove(values.Length - 1) + ")";
            }
            catch (Exception ex)
            {
                throw new ArgumentException(ex.Message ?? "");
            }
        }

        /// <summary>
        /// Builds the same column and value lists as DadosInsercaoCampos but lets exceptions
        /// propagate unchanged.
        /// </summary>
        private void DadosAtualizaCampos(T obj, out string insert, out string values, params object[] valoresPadrao)
        {
            int indice = 0;
            insert = "(";
            values = "(";
            var campos = valoresPadrao.Count() == 0 ? _campos : _campos.Concat(_camposPadrao);

            foreach (var campo in campos)
            {
                insert += @$"{campo.Nome},";

                if (campo.Propriedade is null)
                {
                    values += @$"{PreparaValue(valoresPadrao[indice++], campo.Tipo, false)},";
                }
                else
                {
                    values += @$"{PreparaValue(campo.Propriedade.GetValue(obj), campo.Tipo, campo.Propriedade.GetCustomAttribute<ForceIntAttribute>() != null)},";
                }

            }
            insert = insert.Remove(insert.Length - 1) + ")";
            values = values.Remove(values.Length - 1) + ")";
        }

        private void DadosBuscaCampos(T obj, out string where)
        {
            where = "";
            // Produces col = value pairs joined by AND for every mapped column not marked
            // IgnoreOnSearch, then strips the final five-character AND separator. If no column
            // qualifies, the Remove call gets a negative index and throws
            // ArgumentOutOfRangeException.
            foreach (var campo in _campos)
            {
                if (campo.Propriedade.GetCustomAttribute<IgnoreOnSearchAttribute>() is not null)
                    continue;
                where += @$"{campo.Nome} = ";
                where += @$"{PreparaValue(campo.Propriedade.GetValue(obj), campo.Tipo, campo.Propriedade.GetCustomAttribute<ForceIntAttribute>() != null)}";
                where += " AND ";
            }
            where = where.Remove(where.Length - 5);
        }

        private string PreparaValue(object value, string dataType, bool forcarInt)
        {
            // ForceInt values are written as plain text with no quoting and no null handling, so a
            // null becomes an empty string; without ForceInt, a null becomes the SQL keyword null.
            if (forcarInt)
            {
                return $"{value}";
            }
            if (value == null)
                return "null";

            // The cases are tested top to bottom. The first INT test also matches SMALLINT and
            // BIGINT, which are written with ToString(). DECIMAL is written with the invariant
            // decimal point.
            switch (dataType.ToUpper())
            {
                // Only a type ending in DATE takes this branch. DATETIME ends in TIME and falls to
                // the next case, which keeps the time down to seconds.
                case string str when str.EndsWith("DATE"):
                    return $"'{(DateTime)value:yyyy-MM-dd}'";
                case string str when str.Contains("DATETIME"):
                    return $"'{(DateTime)value:yyyy-MM-dd HH:mm:ss}'";
                case string str when str.Contains("INT"):
                    return value.ToString();
                case string str when str.Contains("SMALLINT"):
                    return $"{Convert.ToInt16(value)}";
                case string str when str.Contains("INT") || str.Contains("BIGINT"):
                    return $"{value}";
                case string str when str.StartsWith("DECIMAL"):
                    // For example, 1234.5m is written as 1234.5 whatever the current culture.
                    return Convert.ToDecimal(value).ToString(System.Globalization.CultureInfo.InvariantCulture);
                case string str when str.Contains("VARCHAR"):
                // Text is quoted after doubling backslashes and removing single and double quotes,
                // so d'agua is stored as dagua.
                default:
                    return $"'{value.ToString().Replace("\\", "\\\\").Replace("'", "").Replace("\"", "")}'";
            }
        }

        #endregion

        /// <summary>
        /// DropTable comes from BaseRepository. On failure the name stays recorded and false is
        /// returned; on success the name is forgotten, so a later CriarFila rebuilds the table.
        /// </summary>
        public bool ApagarFila(string nomeFila)
        {
            bool retorno = DropTable(nomeFila, true, true);
            if (!retorno)
                return false;
            _filasCriadas.Remove(nomeFila);
            return true;
        }
        /// <summary>
        /// Default naming is the integration name, the prefix, then the TipoFila member name. For
        /// example, pendentes with prefix Cancelamentos gives
        /// &lt;integration&gt;_cancelamentos_pendentes. Subclasses override this method to change
        /// table names.
        /// </summary>
        protected virtual string NomeFila(TipoFila tipoFila, TipoIntegracao integracao, string prefixo)
        {
            return $"{integracao.ToNomeIntegracao().ToLower()}_{prefixo.ToLower()}_{tipoFila}";
        }
    }
    /// <summary>
    /// Describes one queue column. Propriedade is null for the default columns, which is how the
    /// builders tell them apart and take their values from valoresPadrao.
    /// </summary>
    public class Campos
    {
        public Campos(PropertyInfo propriedade, string nome, string tipo)
        {
            Propriedade = propriedade;
            Nome = nome;
            Tipo = tipo;
        }

        public PropertyInfo Propriedade { get; private set; }
        public string Nome { get; private set; }
        public string Tipo { get; private set; }
    }
}
