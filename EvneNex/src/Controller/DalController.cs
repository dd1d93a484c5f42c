/*
 * Builds a MySQL select from filter state, runs it, and maps each row onto new instances of a
 * generic entity type by matching property names to column names, ignoring case. The public
 * methods either load the filter controller from a table name and a where criterion, or take a
 * filter controller from the caller. Both paths go through RecuperaListaInternaAsync, which
 * composes the query with RecuperaQuerySQL and executes it with RecuperaInformacaoDatabaseAsync.
 * While rows are mapped, the current reader is held in a field so AjustaLista and SetarObjeto can
 * read its columns. The single-object methods return the first mapped row or the type's default.
 */
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using EvneNex.DB;
using EvneNex.Interface;
using EvneNex.Model;

namespace EvneNex.Controller;

public class DalController : IDalController
{
    /// <summary>
    /// Case-insensitive comparison used when matching property names against reader column names.
    /// </summary>
    private const StringComparison _ignoreCase = StringComparison.CurrentCultureIgnoreCase;
    /// <summary>
    /// Filter state read when composing the query: table, where criterion, distinct flag and custom
    /// select. The overloads that take a filter controller replace this instance with the caller's.
    /// </summary>
    private IFiltrosController _dalfiltrosController;
    private IDBHelperController _helperController;
    /// <summary>
    /// Reader of the row being mapped. It is assigned before each row is mapped so AjustaLista and
    /// SetarObjeto can look up columns without it being passed to them.
    /// </summary>
    private MySqlDataReader _reader;

    public DalController()
    {
        _dalfiltrosController = ServiceInjector.RecuperaServico<IFiltrosController>();
        _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
    }

    /// <summary>
    /// A non-empty custom select from the filters is returned as is, and table, distinct and where
    /// are then not used. Otherwise the result looks like "select  distinct id,nome from clientes
    /// where ativo = 1 " when distinct is set and a criterion exists.
    /// </summary>
    private string RecuperaQuerySQL<TEntidade>()
    {
        StringBuilder query = new StringBuilder();

        if (!string.IsNullOrEmpty(_dalfiltrosController.SelectQuery(string.Empty)))
        {
            query.Append(_dalfiltrosController.SelectQuery(string.Empty));
            return query.ToString();
        }

        query.Append($"select ");
        if (_dalfiltrosController.Distinct)
        {
            query.Append($" distinct ");
        }

        query.Append(RecuperaCamposEntidade<TEntidade>());

        query.Append($" from {_dalfiltrosController.Tabela(string.Empty)} ");

        if (!string.IsNullOrEmpty(_dalfiltrosController.Where(string.Empty)))
        {
            query.Append($"where {_dalfiltrosController.Where(string.Empty)} ");
            return query.ToString();
        }

        return query.ToString();
    }
    /// <summary>
    /// Property names of TEntidade are lowercased and deduplicated, and generic-collection
    /// properties are skipped. A property of object type contributes the property names of its own
    /// type instead of its own name. Names are then kept only if the table schema has a matching
    /// column, ignoring case. If none match, or anything throws (for example a type with no
    /// parameterless constructor), " * " is returned so the query selects all columns.
    /// </summary>
    private string RecuperaCamposEntidade<TEntidade>()
    {
        List<string> retSchema = new();
        try
        {
            var objAtual = Activator.CreateInstance(typeof(TEntidade));
            foreach (PropertyInfo property in objAtual.GetType().GetProperties().Where(p => p.PropertyType.Namespace != "System.Collections.Generic").ToList())
            {
                if (Type.GetTypeCode(property.PropertyType) == TypeCode.Object)
                {
                    // The nested type is resolved by its full name plus the declaring assembly's
                    // simple name, which is the text of the assembly full name before the first
                    // comma.
                    string assembly = property.DeclaringType.Assembly.FullName.Split(',')[0];
                    var propAux = Activator.CreateInstance(Type.GetType($"{property.PropertyType.FullName}, {assembly}"));

                    RecuperaCamposEntidade(retSchema, propAux);
                    continue;
                }

                if (!retSchema.Where(p => p.Equals(property.Name.ToLower())).Any())
                {
                    retSchema.Add(property.Name.ToLower());
                }
            }

            var sqlSchema = new List<string>();

            // The schema is read for the table currently held in the filters.
            List<MSchemaBanco> schema = _helperController.RecuperaShemaTabela(_dalfiltrosController.Tabela(string.Empty), BancoConexao.velrivel);

            foreach (var item in retSchema)
            {
                if (schema.Where(p => string.Equals(p.Column_Name, item.ToString(), StringComparison.CurrentCultureIgnoreCase)).Any())
                {
                    sqlSchema.Add(item);
                }
            }

            if (!sqlSchema.Any())
            {
                return " * ";
            }

            return string.Join(",", sqlSchema);
        }
        catch
        {
            return " * ";
        }
    }

    /// <summary>
    /// Adiciona os nomes das propriedades do objeto na lista informada (listaResponse)
    /// </summary>
    private void RecuperaCamposEntidade(List<string> listaResponse, object objetoAtual)
    {
        try
        {
            // Only one level is expanded here: each nested property is added by name whatever its
            // type.
            foreach (PropertyInfo property in objetoAtual.GetType().GetProperties().Where(p => p.PropertyType.Namespace != "System.Collections.Generic").ToList())
            {
                if (listaResponse.Where(p => p.Equals(property.Name.ToLower())).Any())
                {
                    continue;
                }

                listaResponse.Add(property.Name.ToLower());
            }
        }
        catch
        {
            throw;
        }
    }
    /// <summary>
    /// Recupera a lista de acordo com o tipo de classe enviado
    /// </summary>
    private async Task<List<TEntidade>> RecuperaInformacaoDatabaseAsync<TEntidade>(string query)
    {
        // The list starts empty and is returned empty, never null, when the query yields no rows.
        List<TEntidade> retorno = new();

        try
        {
            using (IDbConnection conexao = _helperController.ConexaoBD(BancoConexao.velrivel))
            using (MySqlDataReader reader = (MySqlDataReader)_helperController.RecuperaReader(query, conexao, -1))
            {
                // A null reader is reported as an inconsistency in the query syntax.
                if (reader == null)
                {
                    throw new Exception("Informações inconsistentes na sintaxe da query de recuperação das informações do banco de dados.");
                }

                if (!reader.HasRows)
                {
                    return await Task.FromResult(retorno);
                }

                while (reader.Read())
                {
                    // Must be set before AjustaLista and SetarObjeto run, since both read the row
                    // through this field.
                    _reader = reader;
                    var entidadeAtual = Activator.CreateInstance(typeof(TEntidade));
                    foreach (PropertyInfo itemX in AjustaLista(entidadeAtual))
                    {
                        // TimeSpan, byte arrays and nullable types also report TypeCode.Object, so
                        // they are excluded here. This lets them be set directly as column values
                        // instead of being built as nested entities.
                        if (Type.GetTypeCode(itemX.PropertyType) == TypeCode.Object && !string.Equals(itemX.PropertyType.Name, "TimeSpan") && !itemX.PropertyType.Name.Contains("Byte[]")
                            && Nullable.GetUnderlyingType(itemX.PropertyType) == null)
                        {
                            string assembly = itemX.DeclaringType.Assembly.FullName.Split(',')[0];
                            Type tipoAux = Type.GetType($"{itemX.PropertyType.FullName}, {assembly}");

                            // A type that cannot be found in the declaring assembly leaves the
                            // property at its default.
                            if (tipoAux == null)
                            {
                                continue;
                            }

                            var entidadeX = Activator.CreateInstance(tipoAux);

                            if (entidadeX == null)
                            {
                                continue;
                            }

                            foreach (PropertyInfo itX in AjustaLista(entidadeX))
                            {
                                SetarObjeto(itX, entidadeX);
                            }

                            // The nested entity is filled from the same row as its parent. A
                            // column such as "id" therefore sets both the parent's and the nested
                            // entity's "Id" property.
                            itemX.SetValue(entidadeAtual, entidadeX, null);

                            entidadeX = null;

                            continue;
                        }

                        SetarObjeto(itemX, entidadeAtual);
                    }

                    retorno.Add((TEntidade)entidadeAtual);
                }
            }
        }
        catch
        {
            throw;
        }

        return await Task.FromResult(retorno);
    }

    /// <summary>
    /// Skips generic collections and repeated names. It keeps object-typed properties whenever the
    /// reader has at least one column, and other properties only when a column of the same name
    /// exists. With zero columns nothing is kept.
    /// </summary>
    private List<PropertyInfo> AjustaLista(object entidade)
    {
        List<PropertyInfo> ret = new List<PropertyInfo>();
        foreach (PropertyInfo item in entidade.GetType().GetProperties())
        {
            bool bIncluir = false;
            if (!string.Equals(item.PropertyType.Namespace, "System.Collections.Generic", StringComparison.CurrentCultureIgnoreCase)
                && !ret.Any(p => string.Equals(p.Name, item.Name, _ignoreCase)))
            {
                for (int i = 0; i < _reader.FieldCount; i++)
                {
                    if (Type.GetTypeCode(item.PropertyType) == TypeCode.Object)
                    {
                        bIncluir = true;
                    }
                    else if (string.Equals(item.Name, _reader.GetName(i), _ignoreCase))
                    {
                        bIncluir = true;
                    }

                    if (bIncluir)
                    {
                        ret.Add(item);
                        break;
                    }
                }
            }
        }

        return ret;
    }
    /// <summary>
    /// A property with no matching column is left unchanged. Enums receive the raw value. Nullable
    /// types receive null for null or DBNull, otherwise the value converted to the underlying type.
    /// Other types are converted with Convert.ChangeType using the current culture.
    /// </summary>
    private void SetarObjeto(PropertyInfo itemX, object entidadeX)
    {
        for (int i = 0; i < _reader.FieldCount; i++)
        {
            if (string.Equals(itemX.Name, _reader.GetName(i), _ignoreCase))
            {
                var valor = _helperController.RecuperaCampoReader(_reader, _reader.GetName(i));

                if (itemX.PropertyType.IsEnum)
                {
                    itemX.SetValue(entidadeX, valor, null);
                    break;
                }

                Type tipoBase = Nullable.GetUnderlyingType(itemX.PropertyType);
                if (tipoBase != null)
                {
                    // For example, an int? property gets null from DBNull and 5 from a long 5.
                    itemX.SetValue(entidadeX, valor == null || valor is DBNull ? null : Convert.ChangeType(valor, tipoBase, CultureInfo.CurrentCulture), null);
                    break;
                }

                itemX.SetValue(entidadeX, Convert.ChangeType(valor, itemX.PropertyType, CultureInfo.CurrentCulture), null);

                break;
            }
        }
    }
    private async Task<List<TEntidade>> RecuperaListaInternaAsync<TEntidade>()
    {
        return await RecuperaInformacaoDatabaseAsync<TEntidade>(RecuperaQuerySQL<TEntidade>());
    }
    private TEntidade RecuperaObjetoInterno<TEntidade>()
    {
        // Blocks until the asynchronous list completes, then takes the first element, or the
        // default when the list is empty.
        List<TEntidade> lista = RecuperaListaInternaAsync<TEntidade>().Result;
        return lista == null ? default(TEntidade) : lista.FirstOrDefault();
    }
    public async Task<List<TEntidade>> RecuperaListaAsync<TEntidade>(string nomeTabela, string criterioQuery, bool distinct = false)
    {
        // Clearing first keeps the table, criterion or custom select of an earlier call out of
        // this query.
        _dalfiltrosController.Clear();
        _dalfiltrosController.Tabela(nomeTabela);
        _dalfiltrosController.Distinct = distinct;

        if (!string.IsNullOrEmpty(criterioQuery))
        {
            _dalfiltrosController.Where(criterioQuery);
        }

        return await RecuperaListaInternaAsync<TEntidade>();
    }
    public async Task<List<TEntidade>> RecuperaListaAsync<TEntidade>(IFiltrosController dalFiltros)
    {
        // The caller's filter controller stays held after this call and is cleared once the query
        // has run.
        _dalfiltrosController = dalFiltros;
        var lista = await RecuperaListaInternaAsync<TEntidade>();
        _dalfiltrosController.Clear();
        return lista;
    }
    public TEntidade RecuperaObjeto<TEntidade>(string nomeTabela, string criterioQuery)
    {
        // Unlike the list overload, this path does not set distinct, so Distinct holds whatever
        // value Clear leaves.
        _dalfiltrosController.Clear();
        _dalfiltrosController.Tabela(nomeTabela);

        if (!string.IsNullOrEmpty(criterioQuery))
        {
            _dalfiltrosController.Where(criterioQuery);
        }

        return RecuperaObjetoInterno<TEntidade>();
    }
    public TEntidade RecuperaObjeto<TEntidade>(IFiltrosController dalFiltros)
    {
        // Replaces the held filter controller with the caller's, then clears it after the first
        // row is taken.
        _dalfiltrosController = dalFiltros;
        TEntidade retorno = RecuperaObjetoInterno<TEntidade>();
        _dalfiltrosController.Clear();
        return retorno;
    }
}
