/*
 * Maps a class's public properties onto the rows of one table and runs SELECT, INSERT and UPDATE
 * statements through a shared connection, using MySqlParameter values. A derived type passes
 * itself as T, and its constructor hands the table name and the object itself to three nested
 * builders. Those builders read the object's live property values each time SQL is built, so
 * criteria come from whatever the properties hold at call time. A property counts as a criterion
 * or a value to write when it differs from its type's default or, for [Key] lookups, from its
 * [DefaultValue]. Query results become new T instances by matching column names to property names
 * through reflection. EntityDinamica resolves date and store tokens in the table name before
 * handing it to the base constructor.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using System.Text;
using System.Text.RegularExpressions;
using System.Reflection;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using MySql.Data.MySqlClient;
using System.Data.Common;
using System.ComponentModel.DataAnnotations.Schema;

namespace CydeRo.Entities
{
	/// <summary>
	/// T must be the deriving class itself, because the constructor casts this to T and that cast
	/// throws InvalidCastException otherwise. Every public property without [NotMapped] is treated
	/// as a column of the table.
	/// </summary>
	public abstract class Entity<T> where T : class
	{
        public  const bool USANDO_ODBC = false;
        private readonly string _nomeTabela;
        private readonly SelectConstrutor _selectConstrutor;
        private readonly UpdateConstrutor _updateConstrutor;
        private readonly InsertConstrutor _insertConstrutor;
		/// <summary>
		/// The connection is never opened or closed here, so it has to be open before any query
		/// method runs. It must also be a DbConnection, since each method casts it to one.
		/// </summary>
		private readonly IDbConnection _connection;
		public Entity(string nomeTabela, IDbConnection connection)
		{
            _nomeTabela = nomeTabela;		
			_connection = connection;
            // The builders keep a reference to this object, not a copy of its values, so changing
            // a property after construction changes the next generated statement.
            _selectConstrutor = new SelectConstrutor(nomeTabela, (T)(object)this);
            _updateConstrutor = new UpdateConstrutor(nomeTabela, (T)(object)this);
            _insertConstrutor = new InsertConstrutor(nomeTabela, (T)(object)this);

        }

        /// <summary>
        /// Leaves the table name, connection and builders null, so an instance built only through
        /// this constructor carries data but cannot run the query methods.
        /// </summary>
        protected Entity()
        {
        }

        #region Metodos relacionados ao Usuario

        public List<T> Buscar()
		{
            string consultaSql = _selectConstrutor.ConstruirBusca(out var parametros);
            List<T> resultados = new List<T>();
			var cmd = ((DbConnection)_connection).CreateCommand();
			cmd.CommandText = consultaSql;
			// PreencherParametros returns the same command, so this using disposes it after the
			// reader, which is disposed first.
			using(cmd = PreencherParametros(cmd, parametros))
			using (var reader = cmd.ExecuteReader())
			{
				while (reader.Read())
				{
					resultados.Add(this.Preencher(reader));
				}
			}

			return resultados;
		}

		/// <summary>
		/// Runs the same query as Buscar but stops at the first row, and returns null when no row
		/// matches. Further matching rows are not read.
		/// </summary>
		public T BuscarObjUnico()
        {
            string consultaSql = _selectConstrutor.ConstruirBusca(out var parametros);
            var cmd = ((DbConnection)_connection).CreateCommand();
            cmd.CommandText = consultaSql;
            using (cmd = PreencherParametros(cmd, parametros))
            using (var reader = cmd.ExecuteReader())
            {
                if (reader.Read())
                {
                   return this.Preencher(reader);
                }
            }
            return null;
        }

        public void Atualizar(T novo)
        {
            string atualizarSql = _updateConstrutor.ConstruirUpdate(novo,
                out var parametros);

            ExecutarQuery(atualizarSql, parametros);
        }

        /// <summary>
        /// Lists every mapped column. [DatabaseGenerated] properties are sent as null parameters,
        /// and properties at their default are inserted with that default value rather than left
        /// out.
        /// </summary>
        public void Inserir()
        {
            string inserirSql = _insertConstrutor.ConstruirInsert(out var parametros);

            ExecutarQuery(inserirSql, parametros);
        }

        /// <summary>
        /// Looks the row up by its [Key] properties. With no match it inserts just the non-default
        /// properties; otherwise it updates only the columns that differ from the first row found.
        /// At least one [Key] property must hold a value other than its default, or the lookup has
        /// an empty WHERE.
        /// </summary>
        public void InserirOuAtualizarDiferencas()
        {
            List<T> existente = BuscarPorChaves();
            string sql;
            Dictionary<string, object> parametros;
            if (existente.Count() == 0)
            {
                sql = _insertConstrutor.ConstruirInsert(out parametros, true);
            }
            else
            {
                sql = _updateConstrutor.ConstruirUpdateDiferencas(existente.First(), out parametros);
            }

            // ConstruirUpdateDiferencas returns an empty string when nothing differs, and in that
            // case no statement runs.
            if (!string.IsNullOrEmpty(sql))
            {
                ExecutarQuery(sql, parametros);
            }
        }

        /// <summary>
        /// Matches on [Key] properties whose value differs from their [DefaultValue] or type
        /// default, compared against this object's current values.
        /// </summary>
        public List<T> BuscarPorChaves()
        {
            string consultaSql = _selectConstrutor.ConstruirBuscaPorChave(out var parametros);
            List<T> resultados = new List<T>();
            var cmd = ((DbConnection)_connection).CreateCommand();
            cmd.CommandText = consultaSql;
            using (cmd = PreencherParametros(cmd, parametros))
            using (var reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    resultados.Add(this.Preencher(reader));
                }
            }

            return resultados;
        }

        #endregion

        private DbCommand ConverterParametrosNomeadosParaPosicionais(DbCommand command)
        {
            List<DbParameter> newParameters = new List<DbParameter>();
            command.CommandText = Regex.Replace(command.CommandText, @"(@?@\w+)", match =>
            {
                var dbParam = command.Parameters.OfType<DbParameter>().FirstOrDefault(
                    a => a.ParameterName == match.Groups[1].Value);
                if (dbParam != null)
                {

                    int index = newParameters.Count;
                    var newDbParam = command.CreateParameter();
                    newDbParam.ParameterName = "@parameter" + index;
                    newDbParam.Value = dbParam.Value;
                    newParameters.Add(newDbParam);
                }

                return "?";
            }, RegexOptions.None);

            command.Parameters.Clear();
            command.Parameters.AddRange(newParameters.ToArray());

            return command;
        }

        /// <summary>
        /// Sets up the command the same way as the query methods but discards any result, and the
        /// command is disposed when the method returns.
        /// </summary>
        private void ExecutarQuery(string sql, Dictionary<string, object> parametros)
        {
            var cmd = ((DbConnection)_connection).CreateCommand();
            cmd.CommandText = sql;
            using (cmd = PreencherParametros(cmd, parametros))
            { 
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds a fresh T for each row. Properties with no matching column (compared
        /// case-insensitively) keep whatever the parameterless constructor gave them, and each
        /// value passes through DynamicConvert to the property type.
        /// </summary>
        private T Preencher(IDataReader reader)
        {
            var props = typeof(T)
                .GetMappedPropertiies();
            // Passing true lets T's parameterless constructor be protected or private.
            T item = (T) Activator.CreateInstance(typeof(T), true);
            foreach (var prop in props)
            {
                if (this.HasColumn(reader, prop.Name))
                {
                    prop.SetValue(item, this.DynamicConvert(reader[prop.Name], prop.PropertyType));
                }
            }

            return item;
        }

        /// <summary>
        /// Scans the column names linearly, and this runs once for each property of each row.
        /// </summary>
        private bool HasColumn(IDataReader dr, string columnName)
        {
            for (int i = 0; i < dr.FieldCount; i++)
            {
                if (dr.GetName(i).Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Keys already carry the @ prefix from the builders. Each value becomes a MySqlParameter,
        /// so commands are expected to come from a MySQL connection.
        /// </summary>
        private DbCommand PreencherParametros(DbCommand cmd, Dictionary<string, object> parametros)
        {
            foreach (var par in parametros)
            {
                cmd.Parameters.Add(new MySqlParameter(par.Key, par.Value));
            }
                return cmd;
        }

        /// <summary>
        /// Null and DBNull become null, and a value already of the property's type is returned as
        /// is. Otherwise Nullable&lt;X&gt; is unwrapped to X and Convert.ChangeType converts.
        /// Example: a long 7 read for an int? property comes back as int 7.
        /// </summary>
        private object DynamicConvert(object obj, Type castTo)
        {
            if (obj == null || obj == DBNull.Value)
                return null;
            if (obj.GetType() == castTo)
                return obj;

            if (IsNullable(castTo))
            {
                castTo = Nullable.GetUnderlyingType(castTo);
            }

            return Convert.ChangeType(obj, castTo);
        }

        private bool IsNullable(Type type)
        {
            return Nullable.GetUnderlyingType(type) != null;
        }

        #region Construtores de SQL
        /// <summary>
        /// Holds the table name and the live entity (_atual). It gathers column names and values by
        /// walking GetMappedPropertiies, so column lists and value lists line up by position.
        /// </summary>
        private abstract class BaseConstrutor
        {
            protected readonly string _nomeTabela;
            protected readonly T _atual;
            public BaseConstrutor(string nomeTabela, T atual)
            {
                this._nomeTabela = nomeTabela;
                this._atual = atual;
            }

            protected void ConstruirWhere(ref StringBuilder sb, Dictionary<string,object> criteriosBusca, out Dictionary<string, object> parametros)
            {
                parametros = new Dictionary<string, object>();
                sb.Append(" WHERE ");
                for (int i = 0; i < criteriosBusca.Count; i++)
                {
                    var keyValuePair = criteriosBusca.ElementAt(i);
                    String campo = keyValuePair.Key;
                    if (i > 0)
                    {
                        sb.Append(" AND ");
                    }
                    sb.Append(campo);
                    sb.Append(" = ");
                    var parametroBusca = "@" + campo;
                    sb.Append(parametroBusca);
                    parametros.Add("@"+campo, keyValuePair.Value);
                }

            }

            private Dictionary<string, object> InternalEncontrarValoresCampos(T objeto, bool todos, bool apenasChaves, T antigo = null)
            {
                var ComValorInserido = new Dictionary<string, object>();
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies())
                {
                    bool conditionToAdd;
                    object propValue;
                    if (apenasChaves)
                    {
                        conditionToAdd = ContemValorInserido(objeto, prop, out propValue);
                    }
                    else
                    {
                        var defaultValue = prop.PropertyType.IsValueType ? Activator.CreateInstance(prop.PropertyType) : null;
                        propValue = prop.GetValue(objeto);
                        conditionToAdd = !Equals(propValue, defaultValue);
                    }
                
                    if (conditionToAdd || todos)
                    {
                        if (!apenasChaves && prop.GetCustomAttribute<DatabaseGeneratedAttribute>() != null)
                        {
                            propValue = null;
                        }
                        if (!apenasChaves || prop.GetCustomAttribute<System.ComponentModel.DataAnnotations.KeyAttribute>() != null)
                            ComValorInserido.Add(prop.Name, propValue);
                    }
                }
                return ComValorInserido;
            }
            protected Dictionary<string, object> EncontrarValoresCamposDiferentes(T novo, T antigo, bool todos = false) => InternalEncontrarValoresCampos(novo, todos, false, antigo);

            protected Dictionary<string, object> EncontrarValoresCampos(T objeto, bool todos = false) => InternalEncontrarValoresCampos(objeto, todos, false);

            protected Dictionary<string, object> EncontrarValoresCamposChaves(T objeto) => InternalEncontrarValoresCampos(objeto, false, true);

            /// <summary>
            /// Keeps [Key] properties holding a value other than their [DefaultValue] or type
            /// default. A database-generated key is kept with a null value, which ComValoresAtuais
            /// later refills.
            /// </summary>
            protected Dictionary<string, object> EncontrarValoresChaves(T objeto, bool todos = false)
            {
                Dictionary<string, object> criteriosBusca = new Dictionary<string, object>();
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies())
                {
                    if (ContemValorInserido(objeto, prop, out var value) || todos)
                    {
                        if (prop.GetCustomAttribute<DatabaseGeneratedAttribute>() != null)
                        {
                            value = null;
                        }
                        if (prop.GetCustomAttribute<System.ComponentModel.DataAnnotations.KeyAttribute>() != null)
                            criteriosBusca.Add(prop.Name, value);
                    }
                }

                return criteriosBusca;
            }

            /// <summary>
            /// Overwrites each collected value with the current value read from _atual, changing
            /// and returning the same dictionary. This undoes the null set for [DatabaseGenerated]
            /// properties, so such a key holding a value still filters by that value.
            /// </summary>
            protected Dictionary<string, object> ComValoresAtuais(Dictionary<string, object> criterios)
            {
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies().Where(p => criterios.ContainsKey(p.Name)))
                {
                    criterios[prop.Name] = prop.GetValue(this._atual);
                }
                return criterios;
            }

            /// <summary>
            /// Returns every mapped property name; these serve as the SELECT list and as the full
            /// INSERT column list.
            /// </summary>
            protected List<string> EncontraCamposBusca()
            {
                var camposBusca = new List<string>();
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies())
                {
                    camposBusca.Add(prop.Name);
                }

                return camposBusca;
            }

            /// <summary>
            /// A [DefaultValue] is the value that means unset; without one, or with a null one, the
            /// type default is used instead. Comparison is object.Equals on boxed values, so types
            /// must match: a long property with [DefaultValue(0)] holding 0L counts as set, because
            /// an int 0 and a long 0 are not Equal.
            /// </summary>
            private bool ContemValorInserido(T objeto, PropertyInfo prop, out object value)
            {
                var defaultValue = prop.GetCustomAttribute<DefaultValueAttribute>()?.Value;
                if (defaultValue == null)
                {
                    defaultValue = prop.PropertyType.IsValueType ? Activator.CreateInstance(prop.PropertyType) : null;
                }

                value = prop.GetValue(objeto);
                return !Equals(value, defaultValue);
            }

            protected List<string> EncontraCamposComValorInserido(T objeto)
            {
                var camposBusca = new List<string>();
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies())
                {
                    var defaultValue = prop.PropertyType.IsValueType ? Activator.CreateInstance(prop.PropertyType) : null;
                    if (!Equals(prop.GetValue(objeto), defaultValue))
                    {
                        camposBusca.Add(prop.Name);
                    }
                }

                return camposBusca;
            }

        }

        /// <summary>
        /// Builds SELECT statements that read every mapped column.
        /// </summary>
        private class SelectConstrutor : BaseConstrutor
        {
            public SelectConstrutor(string nomeTabela, T atual) : base (nomeTabela,atual)
            {
            }

            public string ConstruirBusca(out Dictionary<string,object> parametros)
            {
                StringBuilder sb = new StringBuilder("SELECT ");

                EncontrarCamposCriteriosBusca(out var criteriosBusca, out var camposBusca);
                sb.Append(String.Join(",", camposBusca));
                sb.Append(" FROM ");
                sb.Append(this._nomeTabela);
                // With no field holding a value there is no criterion, so every row is read.
                if (criteriosBusca.Count > 0)
                    this.ConstruirWhere(ref sb, criteriosBusca, out parametros);
                else
                    parametros = new Dictionary<string, object>();
                return sb.ToString();
            }

            /// <summary>
            /// Unlike ConstruirBusca, it always appends WHERE, even when there are no key criteria.
            /// </summary>
            public string ConstruirBuscaPorChave(out Dictionary<string, object> parametros)
            {
                StringBuilder sb = new StringBuilder("SELECT ");

                EncontrarCamposCriteriosBuscaPorChave(out var criteriosBusca, out var camposBusca);
                sb.Append(String.Join(",", camposBusca));
                sb.Append(" FROM ");
                sb.Append(this._nomeTabela);
                this.ConstruirWhere(ref sb, criteriosBusca, out parametros);
                return sb.ToString();
            }

            private void EncontrarCamposCriteriosBusca(out Dictionary<string, object> criteriosBusca, out List<string> camposBusca)
            {
                camposBusca = EncontraCamposBusca();
                // Criteria are this object's non-default properties, carrying their live values.
                criteriosBusca = ComValoresAtuais(EncontrarValoresCampos(this._atual));
            }

            private void EncontrarCamposCriteriosBuscaPorChave(out Dictionary<string, object> criteriosBusca, out List<string> camposBusca)
            {
                camposBusca = EncontraCamposBusca();
                criteriosBusca = ComValoresAtuais(EncontrarValoresChaves(this._atual));
            }

        }

        private class UpdateConstrutor : BaseConstrutor
        {
            public UpdateConstrutor(string nomeTabela, T atual) : base(nomeTabela, atual)
            {
            }

            public string ConstruirUpdate(T novo, out Dictionary<string, object> parametros)
            {
                // The WHERE side uses this object's own values, so the row is found by what the
                // entity currently holds, not by novo.
                var criteriosBusca = ComValoresAtuais(EncontrarValoresCamposUpdate(_atual));
                StringBuilder sb = new StringBuilder("UPDATE ")
                        .Append(this._nomeTabela);

                ConstruirSet(ref sb, novo, out var parametrosSet);

                ConstruirWhere(ref sb, criteriosBusca, out var parametrosWhere);

                parametros = parametrosSet.Concat(parametrosWhere).ToDictionary(x => x.Key, x => x.Value);

                return sb.ToString();
            }

            /// <summary>
            /// Keeps every property that differs from its type default, with [DatabaseGenerated]
            /// values set to null. On the WHERE path, ComValoresAtuais then puts the real values
            /// back.
            /// </summary>
            protected Dictionary<string, object> EncontrarValoresCamposUpdate(T objeto, bool todos = false)
            {
                Dictionary<string, object> ComValorInserido = new Dictionary<string, object>();
                foreach (PropertyInfo prop in typeof(T).GetMappedPropertiies())
                {
                    var defaultValue = prop.PropertyType.IsValueType ? Activator.CreateInstance(prop.PropertyType) : null;
                    object propValue = prop.GetValue(objeto);
                    if (!Equals(propValue, defaultValue) || todos)
                    {
                        if(prop.GetCustomAttribute<DatabaseGeneratedAttribute>()!=null)
                        {
                            propValue = null;
                        }
                        ComValorInserido.Add(prop.Name,propValue);
                    }
                }
                return ComValorInserido;
            }

            /// <summary>
            /// The WHERE uses the [Key] values of the row read from the database, and
            /// database-generated keys are not nulled here. Parameters are filled even when the
            /// returned SQL is empty.
            /// </summary>
            public string ConstruirUpdateDiferencas(T existente, out Dictionary<string, object> parametros)
            {
                var criteriosBusca = EncontrarValoresCamposChaves(existente);

                StringBuilder sb = new StringBuilder("UPDATE ")
                    .Append(this._nomeTabela);

                var result = ConstruirSetDiferencas(ref sb, this._atual, existente, out var parametrosSet);

                ConstruirWhere(ref sb, criteriosBusca, out var parametrosWhere);

                parametros = parametrosSet.Concat(parametrosWhere).ToDictionary(x => x.Key, x => x.Value);

                if (!result)
                    return "";

                return sb.ToString();
            }

            private bool ConstruirSetDiferencas(ref StringBuilder sb, T novo, T antigo, out Dictionary<string , object> parametros)
            {
                parametros = new Dictionary<string, object>();
                sb.Append(" SET ");
                var dicNovo = this.EncontrarValoresCampos(novo, true);
                var dicAntigo = this.EncontrarValoresCampos(antigo, true);
                var len = 0;


                for (int i = 0; i < dicNovo.Count; i++)
                {
                    var itemNovo = dicNovo.ElementAt(i);
                    var itemAntigo = dicAntigo.ElementAt(i);
                    // For these four columns, a null new value is skipped, so null never
                    // overwrites them here.
                    if ((itemNovo.Key == "WsNprot_Canc" ||
                        itemNovo.Key == "XMLNFCE" ||
                        itemNovo.Key == "XMLNFCE_CANC" ||
                        itemNovo.Key == "XMLNFCE_INUT") &&
                        itemNovo.Value == null)
                        continue;
                        
                    if (!DeepEquals(itemNovo.Value, itemAntigo.Value))
                    {
                        var prop = novo.GetType().GetProperties().First(p => p.Name == itemNovo.Key);
                        // A property left at its type default does not overwrite a column that
                        // already holds the declared [DefaultValue]. Example: [DefaultValue(1)]
                        // int Status stored as 1 with the entity at 0 is skipped; stored as 3 with
                        // the entity at 0, Status = @vStatus is written with 0.
                        var defaultValueIgualAntigo = prop.GetCustomAttribute<DefaultValueAttribute>()?.Value.Equals(itemAntigo.Value);
                        var defaultValue = prop.PropertyType.IsValueType ? Activator.CreateInstance(prop.PropertyType) : null;
                        if (defaultValueIgualAntigo == true && DeepEquals(itemNovo.Value, defaultValue))
                            continue;
                        // The @v prefix keeps SET parameter names apart from the @-prefixed WHERE
                        // names, so merging both dictionaries creates no duplicate keys.
                        var parameter = "@v" + itemNovo.Key;
                        sb.Append(itemNovo.Key)
                            .Append(" = ").Append(parameter);
                        sb.Append(", ");
                        parametros.Add(parameter, itemNovo.Value);
                        len += 1;
                    }


                }
                // Every assignment is followed by ", ", so the last comma in the builder belongs
                // to the final assignment. Removing it leaves only a trailing space before WHERE.
                var comma = sb.ToString().LastIndexOf(',');
                if (comma >= 0)
                {
                    sb.Remove(comma, 1);
                }

                return len > 0;
            }

            /// <summary>
            /// Equal references, including two nulls, are equal, while differing runtime types are
            /// not, so an int and a long both holding 5 compare unequal. Value types use Equals and
            /// strings use ordinal ==. Arrays compare element by element, so two byte[] {1, 2} are
            /// equal, and other classes recurse through their public properties.
            /// </summary>
            public static bool DeepEquals(object obj, object another)
            {
                if (ReferenceEquals(obj, another)) return true;
                if ((obj == null) || (another == null)) return false;
                if (obj.GetType() != another.GetType()) return false;

                if (!obj.GetType().IsClass) return obj.Equals(another); //value type

                if (obj.GetType() == typeof(string)) return ((string)obj) == ((string)another); //string

                if (obj is Array) return ((Array)obj).Cast<object>().SequenceEqual(((Array)another).Cast<object>());

                var result = true;
                foreach (var property in obj.GetType().GetProperties())
                {
                    var objValue = property.GetValue(obj);
                    var anotherValue = property.GetValue(another);               
                    if (!DeepEquals(objValue, anotherValue)) result = false;
                }

                return result;
            }

            /// <summary>
            /// Separators go between items only. If novo has no non-default property, the SET
            /// clause stays empty.
            /// </summary>
            private void ConstruirSet(ref StringBuilder sb, T novo,out Dictionary<string, object> parametros)
            {
                parametros = new Dictionary<string, object>();
                sb.Append(" SET ");
                var ComValorInserido = this.EncontrarValoresCamposUpdate(novo);
                for (int i = 0; i < ComValorInserido.Count; i++)
                {
                    var keyValuePair = ComValorInserido.ElementAt(i);
                    String campo = keyValuePair.Key;
                    var parametro = "@v"+campo;
                    sb.Append(campo)
                        .Append(" = ").Append(parametro);
                    if (i != ComValorInserido.Count - 1)
                    {
                        sb.Append(", ");
                    }
                    parametros.Add(parametro, keyValuePair.Value);
                }

            }
        }

        private class InsertConstrutor : BaseConstrutor
        {
            public InsertConstrutor(string nomeTabela, T atual) : base (nomeTabela, atual)
            {
            }

            /// <summary>
            /// With apenasComValorInserido false, all mapped columns are written. With true, only
            /// properties differing from their type default are written;
            /// InserirOuAtualizarDiferencas uses this form for new rows.
            /// </summary>
            public string ConstruirInsert(out Dictionary<string,object> parametros, bool apenasComValorInserido = false)
            {
                StringBuilder sb = new StringBuilder("INSERT INTO ")
                    .Append(this._nomeTabela);
                this.ConstruirCampos(ref sb, apenasComValorInserido);
                this.ConstruirValues(ref sb, out parametros,apenasComValorInserido);
                return sb.ToString();
            }

            private void ConstruirCampos(ref StringBuilder sb, bool apenasComValorInserido = false)
            {
                List<string> camposBusca;
                if (!apenasComValorInserido)
                    camposBusca = this.EncontraCamposBusca();
                else
                    camposBusca = this.EncontraCamposComValorInserido(this._atual);

                sb.Append(" ( ");
                for (int i = 0; i < camposBusca.Count; i++)
                {
                    String campo = camposBusca[i];
                    sb.Append(campo);
                    if (i != camposBusca.Count - 1)
                    {
                        sb.Append(", ");
                    }
                }
                sb.Append(") ");
            }

            private void ConstruirValues(ref StringBuilder sb, out Dictionary<string, object> parametros, bool apenasComValorInserido = false)
            {
                parametros = new Dictionary<string, object>();
                var ComValorInserido = this.EncontrarValoresCampos(this._atual,!apenasComValorInserido);
                sb.Append("VALUES (");
                for (int i = 0; i < ComValorInserido.Count; i++)
                {
                    var keyValuePair = ComValorInserido.ElementAt(i);
                    String campo = keyValuePair.Key;
                    var parametro = "@v" + campo;
                    sb.Append(parametro);
                    if (i != ComValorInserido.Count - 1)
                    {
                        sb.Append(", ");
                    }

                    parametros.Add(parametro, keyValuePair.Value);
                }

                sb.Append(")").GetType();
            }
        }

        private class DeleteConstrutor : BaseConstrutor
        {
            public DeleteConstrutor(string nomeTabela, T atual) : base(nomeTabela, atual)
            {
            }
        }

        #endregion
    }

	public static class ReflectionExtension
	{
		/// <summary>
		/// GetProperties() returns public properties only, so non-public ones are never mapped, and
		/// [NotMapped] excludes public ones that are not columns.
		/// </summary>
		public static PropertyInfo[] GetMappedPropertiies(this Type type)
		{
            return type.GetProperties().Where(x=>x.GetCustomAttribute<NotMappedAttribute>()==null).ToArray();
		}
	}

    /// <summary>
    /// An entity whose table name comes from a pattern with date and store tokens, so one class can
    /// target per-period or per-store tables.
    /// </summary>
    public abstract class EntityDinamica<T> : Entity<T> where T : class
    {
        private readonly string _nomeTabela;

        /// <summary>
        /// [NotMapped] keeps these helper properties out of the column lists that
        /// GetMappedPropertiies builds.
        /// </summary>
        [NotMapped]
        public string NomeTabela => _nomeTabela;
        [NotMapped]
        public DateTime DataTabela { get; private set; }

        [NotMapped]
        public int LojaTabela { get; private set; }

        /// <summary>
        /// Store number 0 leaves any LJ token in the pattern untouched.
        /// </summary>
        public EntityDinamica(DateTime data, string nomeTabela, IDbConnection connection) 
            : base(InternalNomeTabela(data, nomeTabela, 0,""), connection)
        {
            this.DataTabela = data;
            this._nomeTabela = InternalNomeTabela(data, nomeTabela, 0,"");
        }

        protected EntityDinamica()
        {
        }

        public EntityDinamica(DateTime data, string nomeTabela, int loja, string formatoLoja, IDbConnection connection) 
            : base(InternalNomeTabela(data, nomeTabela, loja, formatoLoja), connection)
        {
            this.DataTabela = data;
            this.LojaTabela = loja;
            this._nomeTabela = InternalNomeTabela(data, nomeTabela, loja, formatoLoja);
        }

        /// <summary>
        /// Replaces case-sensitive tokens anywhere in the pattern. yyyy is replaced before yy so a
        /// four-digit year is not split into two two-digit years; MM and mm both become the
        /// two-digit month, and dd becomes the day. Example: VENDAS_yyMM_LJ with store 7 and format
        /// "00" gives VENDAS_, then the two-digit year and month, then _07. Letters in the base
        /// name that spell a token are replaced too.
        /// </summary>
        private static string InternalNomeTabela(DateTime data, string nomeTabela, int loja, string formatoLoja)
        {
            string result = nomeTabela.Replace("yyyy", data.ToString("yyyy"))
                .Replace("yy", data.ToString("yy"))
                .Replace("MM", data.ToString("MM"))
                .Replace("mm", data.ToString("MM"))
                .Replace("dd", data.ToString("dd"));
            // The store token is replaced only for a positive store number.
            if (loja > 0)
            {
                result = result.Replace("LJ", loja.ToString(formatoLoja));
            }

            return result;
        }
    }
}
