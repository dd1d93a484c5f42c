/*
 * Builds and runs MySQL insert or update statements from fields queued one by one with Add. Add
 * turns each value into ready-to-paste SQL literal text, quoted and escaped by type, and appends
 * it to _listaCampos; byte blobs go to _listaCamposBlob instead. Salvar then chooses insert or
 * update: with an auto-increment field, a value of 0 means insert; without one, a row count over
 * the key criterion decides. Blob columns are written afterwards by a parameterised update, an
 * audit row is saved through a nested Map, and the field lists are reset. Add must therefore be
 * called before Salvar, and every step shares _tabela, _conexao and _hExecucao.
 */
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using EvneNex.DB;
using EvneNex.Interface;

namespace EvneNex.Data
{
    /// <summary>
    /// One queued column: for normal fields Valor is the formatted SQL literal, for blob fields the
    /// raw bytes; any TipoKey other than normal puts the column into the where criterion.
    /// </summary>
    internal class CamposMap
    {
        public string Nome { get; set; }

        public object Valor { get; set; }

        public Map.TipoKeyX TipoKey { get; set; }
    }

    /// <summary>
    /// Classe de Mapeamento de Objetos - ORM
    /// </summary>
    public class Map : IMapController
    {
        private string _tabela = string.Empty;
        /// <summary>
        /// Reused across Salvar calls and only replaced by Clear; Salvar renews just its
        /// QueryExecucao.
        /// </summary>
        private hExecucao _hExecucao;
        /// <summary>
        /// Set on each Salvar call; Incluir, Atualizar and AdicionarAnexo all execute on it.
        /// </summary>
        private IDbConnection _conexao;
        /// <summary>
        /// The queue order fixes the column order in both the insert and the update text.
        /// </summary>
        private List<CamposMap> _listaCampos;
        private List<CamposMap> _listaCamposBlob;

        public Map()
        {
            _listaCampos = new List<CamposMap>();
            _listaCamposBlob = new List<CamposMap>();
            _hExecucao = new hExecucao();
        }

        /// <summary>
        /// Each alias shares a value with one of the three base members, so a check against isKey
        /// also matches PK or PrimaryKey, and isAutoIncrement matches AK.
        /// </summary>
        public enum TipoKeyX
        {
            isNormal = 0,
            isAutoIncrement = 1,
            isKey = 2,
            // Nomes com que o WSLinear (DorveTo) monta seus mapas
            Normal = isNormal,
            None = isNormal,
            Nulo = isNormal,
            PK = isKey,
            PrimaryKey = isKey,
            PrimaryKeyOrNormal = isKey,
            AK = isAutoIncrement,
            Primario_AutoIncremento = isAutoIncrement
        }

        /// <summary>
        /// The aliases share values with base members, so Int is handled exactly as int_, DateTime
        /// as datetime_, and Blob as blobArrayBytes_.
        /// </summary>
        public enum TipoDadoX
        {
            string_,
            bool_,
            date_,
            decimal_,
            int_,
            time_,
            datetime_,
            null_,
            auto_,
            blobArrayBytes_,
            blobLoadFile_,
            blobArrayBytesPath_,
            // Nomes com que o WSLinear (DorveTo) monta seus mapas; os de texto recebem também
            // números e datas, que auto_ formata pelo tipo do valor
            String = auto_,
            VarChar = auto_,
            C = auto_,
            Int = int_,
            Inteiro = int_,
            N = int_,
            DateTime = datetime_,
            Blob = blobArrayBytes_,
        }

        /// <summary>
        /// Método Responsável por Salvar os Dados na Tabela (Verifica se é Update ou Insert)
        /// </summary>
        public hExecucao Salvar(string tabela_, string moduloAuditoria_ = null, string historicoAuditoria_ = null, IDbConnection conexao_ = null)
        {
            // Both are overwritten on every call, so the queued fields go to whichever table is
            // named here.
            _tabela = tabela_;
            _conexao = conexao_;

            // A supplied connection is used only if it is already open; otherwise a new one is
            // created and flagged as owned, so only that one is disposed below.
            bool conexaoPropria = _conexao == null || _conexao.State != ConnectionState.Open;
            if (conexaoPropria)
                _conexao = DBHelper.ConexaoBD();

            // If the table check fails, nothing runs, the queued fields stay queued, and the
            // returned object keeps its earlier state.
            if (DBHelper.TabelaExistente(_tabela))
            {
                try
                {
                    _hExecucao.QueryExecucao = new StringBuilder();

                    // Only the first auto-increment field is considered.
                    var campos = _listaCampos.Where(p => p.TipoKey.Equals(TipoKeyX.isAutoIncrement)).FirstOrDefault();

                    bool isIncluir = false;
                    if (campos == null)
                    {

                        if (_conexao == null)
                        {
                            using (var cone = DBHelper.ConexaoBD())
                                isIncluir = (DBHelper.RecuperaQuantidadeRegistroTabela(_tabela, cone, RecuperaCriterioUpdate()) == 0);
                        }
                        else
                        {
                            // For example, key field id with literal 5 gives the criterion " id=5
                            // "; a count of 0 means the row is missing, so it is inserted.
                            isIncluir = DBHelper.RecuperaQuantidadeRegistroTabela(_tabela, _conexao, RecuperaCriterioUpdate()) == 0;
                        }

                    }
                    else
                    {
                        // Valor holds literal text, so Add("codigo", 0, int_) stores "0" and leads
                        // to an insert; a quoted literal such as "'0'" would make this conversion
                        // throw.
                        isIncluir = Convert.ToInt64(campos.Valor) == 0;
                    }

                    // Must be set before Incluir or Atualizar, because both read it to decide
                    // whether to fill LastId.
                    _hExecucao.isAutoIncrement = campos != null;

                    if (isIncluir)
                        Incluir();
                    else
                        Atualizar();

                    // Runs after the row exists and reuses the key criterion; after an insert,
                    // Incluir has already written the new id back into the auto-increment field,
                    // so the blob update reaches the new row.
                    AdicionarAnexo();

                    // tratamento evitar que faça recursividade e auditar a tabela de autidoria
                    if (_tabela.Equals("auditoria"))
                        moduloAuditoria_ = null;

                    // Auditing needs a successful save and receives the SQL text that actually
                    // ran; a blob failure in AdicionarAnexo clears the success flag and so also
                    // suppresses the audit.
                    if (!string.IsNullOrEmpty(moduloAuditoria_) && _hExecucao.ExecutadocomExito)
                        Auditoria(moduloAuditoria_, isIncluir ? "Inclusão" : "Alteração", historicoAuditoria_, _hExecucao.QueryExecucao.ToString()); // Saving Audit

                    // Lists are reset only after a save that did not throw, so the same Map can
                    // queue the next record.
                    _listaCampos = new List<CamposMap>();
                    _listaCamposBlob = new List<CamposMap>();
                }
                catch (Exception ex)
                {
                    // Logs and rethrows; the finally block still disposes an owned connection.
                    DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod()); throw;
                }
                finally
                {
                    if (conexaoPropria && _conexao != null)
                        _conexao.Dispose();
                }
            }
            else if (conexaoPropria && _conexao != null)
                _conexao.Dispose();
            // This is the shared instance, so a later save on this Map changes the object an
            // earlier caller holds.
            return _hExecucao;
        }

        private string RecuperaCriterioUpdate()
        {
            // Includes both key and auto-increment fields.
            var listaKeys = _listaCampos.Where(p => p.TipoKey != TipoKeyX.isNormal).ToList();

            var sb = new StringBuilder();

            foreach (var item in listaKeys)
            {
                // Builds name=literal pairs joined by "and", e.g. " codigo=7  and  empresa=1 ";
                // with no key fields the result is an empty string.
                sb.Append(string.Format(" {0}={1} ", item.Nome, item.Valor));

                // CamposMap has no equality override, so IndexOf finds each item by reference at
                // its own position.
                if (listaKeys.IndexOf(item) != listaKeys.Count - 1)
                {
                    sb.Append(" and ");
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Gera o SQL de Inclusão e Executa
        /// </summary>
        private bool Incluir()
        {
            try
            {
                var campos = new StringBuilder();
                var valores = new StringBuilder();

                foreach (var campo in _listaCampos)
                {
                    // Puts a comma after every field except the last one.
                    var last = _listaCampos.IndexOf(campo).Equals(_listaCampos.Count - 1) ? "" : ",";
                    campos.Append(string.Format("{0}{1}", campo.Nome, last));
                    // Literals already carry their quotes, so fields codigo "0" and nome "'abc'"
                    // give insert into t (codigo,nome) values (0,'abc').
                    valores.Append(string.Format("{0}{1}", campo.Valor, last));
                }

                _hExecucao.QueryExecucao.Append(string.Format("insert into {0} (", _tabela));
                _hExecucao.QueryExecucao.Append(string.Format("{0}) values ({1})", campos, valores));

                // Failure arrives as the helper's success flag and exception, which are copied
                // rather than thrown.
                var hret = DBHelper.ExecutaInstrucaoSQL(_hExecucao.QueryExecucao.ToString(), _conexao);
                _hExecucao.Exception = hret.Exception;
                _hExecucao.ExecutadocomExito = hret.ExecutadocomExito;

                if (_hExecucao.ExecutadocomExito)
                {
                    if (_hExecucao.isAutoIncrement)
                    {
                        // The auto-increment column itself was inserted as 0, which MySQL normally
                        // treats as a request for the next value. That generated id is read on the
                        // same connection and written back into the field.
                        _hExecucao.LastId = DBHelper.RecuperaLastId(_conexao);

                        var campoAuto = _listaCampos.Where(p => p.TipoKey.Equals(TipoKeyX.isAutoIncrement)).FirstOrDefault();
                        if (campoAuto != null)
                        {
                            campoAuto.Valor = _hExecucao.LastId;
                        }
                    }
                }
            }
            catch
            {
                throw;
            }

            return _hExecucao.ExecutadocomExito;
        }

        /// <summary>
        /// Gera o SQL de Atualização e Executa
        /// </summary>
        private bool Atualizar()
        {
            try
            {
                _hExecucao.QueryExecucao.Append(string.Format("update {0} set ", _tabela));

                foreach (var campo in _listaCampos)
                {
                    var last = _listaCampos.IndexOf(campo).Equals(_listaCampos.Count - 1) ? "" : ",";
                    // Every queued field, keys included, is set; e.g. update t set
                    // codigo=7,nome='x' where codigo=7.
                    _hExecucao.QueryExecucao.Append(string.Format("{0}={1}{2}", campo.Nome, campo.Valor, last));
                }

                _hExecucao.QueryExecucao.Append(string.Format(" where {0} ", RecuperaCriterioUpdate()));

                // Unlike in Incluir, an exception thrown by the helper is caught and stored in
                // Exception instead of propagating.
                _hExecucao.Exception = null;
                try
                {
                    _hExecucao.ExecutadocomExito = DBHelper.ExecutaInstrucaoSQL(_hExecucao.QueryExecucao.ToString(), _conexao).ExecutadocomExito;
                }
                catch (Exception ex)
                {
                    _hExecucao.Exception = ex;
                }

                if (_hExecucao.isAutoIncrement)
                {
                    var campoAuto = _listaCampos.Where(p => p.TipoKey == TipoKeyX.isAutoIncrement).FirstOrDefault();
                    if (campoAuto != null)
                        _hExecucao.LastId = Convert.ToInt64(campoAuto.Valor);
                }
            }
            catch
            {
                throw;
            }

            return _hExecucao.ExecutadocomExito;
        }

        /// <summary>
        /// Método Responsável por Adicionar os Atributos da Tabela
        /// </summary>
        /// <param name="nomeCampo_">Nome Exato do Campo da Tabela</param>
        /// <param name="valor_">Valor a Ser Gravado</param>
        /// <param name="tipodado_">Informar Apenas se erro no Auto(bool ou Int16)</param>
        public void Add(string nomeCampo_, object valor_, TipoDadoX tipodado_ = TipoDadoX.auto_, TipoKeyX tipoKey_ = TipoKeyX.isNormal)
        {
            try
            {
                if (_listaCampos == null)
                    _listaCampos = new List<CamposMap>();

                var _item = new CamposMap
                {
                    Nome = nomeCampo_,
                    TipoKey = tipoKey_
                };

                // valor_get is the unquoted SQL text; the third switch below adds quotes according
                // to the final kind.
                string valor_get = string.Empty;
                string valorRetorno = string.Empty;
                // Callers pass numbers, dates and flags as string_: those are written by their own type.
                if (tipodado_ == TipoDadoX.string_ && valor_ != null && !(valor_ is string)) tipodado_ = TipoDadoX.auto_;

                // First switch: blob kinds are diverted and auto_ becomes a concrete kind chosen
                // from the value's TypeCode.
                switch (tipodado_)
                {
                    case TipoDadoX.blobLoadFile_:
                        // Inserts a load_file call on the escaped path; it is never quoted below,
                        // so it runs as an SQL function.
                        valor_get = " load_file('" + MySqlHelper.EscapeString((string)valor_) + "') ";
                        break;

                    case TipoDadoX.blobArrayBytes_:
                        // The bytes wait for AdicionarAnexo. The field still reaches _listaCampos
                        // with the literal '', so the main statement first writes an empty value.
                        _listaCamposBlob.Add(new CamposMap { Valor = valor_, Nome = nomeCampo_, TipoKey = tipoKey_ });
                        break;

                    case TipoDadoX.blobArrayBytesPath_:
                        byte[] input;
                        // The whole file is read into memory; the int cast bounds the readable
                        // length.
                        using (FileStream fs = new FileStream((string)valor_, FileMode.Open, FileAccess.Read))
                        {
                            using (BinaryReader br = new BinaryReader(fs))
                            {
                                input = br.ReadBytes((int)fs.Length);
                            }
                        }
                        _listaCamposBlob.Add(new CamposMap { Valor = input, Nome = nomeCampo_, TipoKey = tipoKey_ });
                        input = null;
                        break;

                    case TipoDadoX.null_:
                        // Written as SQL null without quotes; the passed value is ignored.
                        valor_get = "null";
                        break;

                    case TipoDadoX.auto_:
                        try
                        {
                            // A null valor_ throws here; the outer catch logs it with the column
                            // name and rethrows.
                            switch (Type.GetTypeCode(valor_.GetType()))
                            {
                                case TypeCode.Boolean:
                                    tipodado_ = TipoDadoX.bool_;
                                    break;

                                case TypeCode.SByte:
                                case TypeCode.Int16:
                                case TypeCode.UInt16:
                                case TypeCode.Byte:
                                case TypeCode.Int32:
                                case TypeCode.UInt32:
                                case TypeCode.Int64:
                                case TypeCode.UInt64:
                                    tipodado_ = TipoDadoX.int_;
                                    break;

                                case TypeCode.Single:
                                case TypeCode.Double:
                                case TypeCode.Decimal:
                                    tipodado_ = TipoDadoX.decimal_;
                                    break;

                                case TypeCode.DateTime:
                                    tipodado_ = TipoDadoX.datetime_;
                                    break;

                                default:
                                    // Strings and any other type end up in text handling, where
                                    // the string cast fails for values that are not strings.
                                    tipodado_ = TipoDadoX.string_;
                                    break;
                            }
                        }
                        catch { throw; }
                        break;

                    default:
                        break;
                }


                var caracterAspas = string.Empty;

                switch (tipodado_)
                {
                    case TipoDadoX.blobLoadFile_:
                    case TipoDadoX.blobArrayBytes_:
                    case TipoDadoX.blobArrayBytesPath_:
                    case TipoDadoX.null_:
                        break;

                    case TipoDadoX.bool_:
                        // Booleans become the unquoted digits 1 or 0.
                        valor_get = (bool)valor_ == true ? "1" : "0";

                        break;

                    case TipoDadoX.date_:
                    case TipoDadoX.datetime_:

                        // date_ and datetime_ require a DateTime value and use the fixed patterns
                        // yyyy-MM-dd and yyyy-MM-dd HH:mm:ss (24-hour clock).
                        DateTime data = (DateTime)valor_;

                        switch (tipodado_)
                        {
                            case TipoDadoX.date_:
                                valor_get = data.ToString("yyyy-MM-dd");
                                break;

                            case TipoDadoX.datetime_:
                                valor_get = data.ToString("yyyy-MM-dd HH:mm:ss");
                                break;
                        }
                        break;

                    case TipoDadoX.time_:

                        switch (Type.GetTypeCode(valor_.GetType()))
                        {
                            case TypeCode.DateTime:
                                // A DateTime keeps the last 8 characters of its culture-dependent
                                // default text, e.g. ending "14:07:09" gives 14:07:09.
                                valor_get = Util.Right(valor_.ToString(), 8);
                                break;

                            default:
                                // Other values keep their first 8 characters, e.g. "14:07:09.123"
                                // becomes 14:07:09.
                                valor_get = Util.Left(valor_.ToString(), 8);
                                break;
                        }

                        valor_get = MySqlHelper.EscapeString(valor_get);

                        break;

                    case TipoDadoX.decimal_:
                        // The current culture may produce a comma separator, so "12,5" is
                        // rewritten as 12.5 for SQL.
                        valor_get = Convert.ToString(Convert.ToDecimal(valor_));

                        if (valor_get.Contains(','))
                        {
                            valor_get = valor_get.Replace(",", ".");
                        }
                        break;

                    case TipoDadoX.int_:

                        // Integers are also formatted through decimal and left unquoted, e.g. 9999
                        // gives 9999.
                        valor_get = Convert.ToString(Convert.ToDecimal(valor_));

                        break;

                    default:
                        valor_get = ((string)valor_);

                        if (valor_get.Contains("'"))
                        {
                            // Single quotes are removed rather than escaped, so "it's" is stored
                            // as "its".
                            valor_get = valor_get.Replace("'", "");
                        }

                        if (valor_get.Contains(@"\"))
                        {
                            // Backslashes become forward slashes, e.g. C:\a becomes C:/a, before
                            // EscapeString runs on the result.
                            valor_get = valor_get.Replace(@"\", "/");
                        }

                        valor_get = MySqlHelper.EscapeString(valor_get);
                        break;
                }


                // load_file text must stay unquoted.
                if (tipodado_ != TipoDadoX.blobLoadFile_)
                {
                    switch (tipodado_)
                    {
                        case TipoDadoX.bool_:
                            break;

                        case TipoDadoX.date_:
                        case TipoDadoX.datetime_:
                        case TipoDadoX.string_:
                        case TipoDadoX.time_:
                        case TipoDadoX.blobArrayBytes_:
                        case TipoDadoX.blobArrayBytesPath_:
                            // Text-like and blob kinds are quoted; int_, decimal_ and null_ fall
                            // through unquoted.
                            caracterAspas = "'";
                            break;

                        default:
                            break;
                    }
                }

                // For example, the string abc becomes 'abc' and the integer 42 stays 42.
                valorRetorno = string.Format("{0}{1}{2}", caracterAspas, valor_get, caracterAspas);

                _item.Valor = valorRetorno;

                // Duplicate names are not merged, so adding a column twice emits it twice.
                _listaCampos.Add(_item);
            }
            catch (Exception ex)
            {
                // A conversion error is logged with the column name and rethrown, and the field is
                // not queued.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), "Erro na conversão do campo: " + nomeCampo_);
                throw;
            }
        }

        /// <summary>
        /// Método Responsável por Contabilizar a Auditoria no sistema
        /// </summary>
        public void Auditoria(string modulo_, string operacao_, string historico_, string csql)
        {
            // Uses a separate Map so the caller's queued fields are untouched. Any failure is
            // swallowed, so auditing never alters the caller's result.
            try
            {
                var aud = new Map();
                // Auto-increment with 0 makes the nested Salvar choose an insert.
                aud.Add("codigo", 0, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
                aud.Add("data", DateTime.Now, TipoDadoX.date_);
                aud.Add("hora", DateTime.Now, TipoDadoX.time_);
                aud.Add("usuario", 9999);
                aud.Add("modulo", modulo_);
                aud.Add("operacao", operacao_);
                aud.Add("historico", historico_ ?? string.Empty);
                aud.Add("csql", csql);
                // The null_ kind writes SQL null whatever string is passed.
                aud.Add("restaurado", "null", TipoDadoX.null_);

                aud.Add("empresa", 999);
                aud.Add("nome_computador", Environment.MachineName);

                // No connection is passed, so the nested save opens its own; auditing is skipped
                // for this table.
                aud.Salvar("auditoria");
            }
            catch { }
        }

        private void AdicionarAnexo()
        {
            // Without blobs, no second statement is issued.
            if (!_listaCamposBlob.Any()) return;

            try
            {
                var campos = new StringBuilder();

                campos.Append(string.Format("update {0} set ", _tabela));

                foreach (var campo in _listaCamposBlob)
                {
                    var last = _listaCamposBlob.IndexOf(campo).Equals(_listaCamposBlob.Count - 1) ? "" : ",";
                    // Each blob column gets a ? placeholder, in list order.
                    campos.Append(string.Format("{0}={1}{2}", campo.Nome, "?", last));
                }

                // Uses the same key criterion as the main statement; after an insert it holds the
                // id written back by Incluir.
                campos.Append(string.Format(" where {0} ", RecuperaCriterioUpdate()));

                // The cast requires _conexao to be a MySqlConnection.
                using (var command = new MySqlCommand(campos.ToString(), (MySqlConnection)_conexao))
                {

                    foreach (var blobCampo in _listaCamposBlob)
                    {
                        command.Parameters.Add("@" + blobCampo.Nome, (MySqlDbType)753);
                        command.Parameters["@" + blobCampo.Nome].Value = blobCampo.Valor;
                    }

                    command.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Blob errors are not rethrown; they mark the whole save as failed.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                _hExecucao.Exception = ex;
                _hExecucao.ExecutadocomExito = false;
            }

        }

        public void Clear()
        {
            // Unlike the reset at the end of Salvar, this also replaces _hExecucao, so results
            // already returned are no longer shared with later saves.
            _listaCampos = new List<CamposMap>();
            _listaCamposBlob = new List<CamposMap>();
            _hExecucao = new hExecucao();
        }
    }
}
