/*
 * Gives data models a small active-record base over a MySQL connection. A subclass fills campos
 * with the values to write and, for updates, camposCorrentes with the row as it was read; Salvar
 * then picks an insert or an update from Id. Incluir, Replace and Atualizar build SQL text in
 * which values become named @pN parameters through ValorParametro. They run through the private
 * ExecutaQuery, which swallows command errors and reports only true or false. Static helpers run
 * ad hoc commands, load one row, convert to and from JSON and write audit rows, and the file also
 * holds the column descriptor Campo, a flags enum of processing groups and a reader for recent
 * error-log rows.
 */
using System;
using System.IO;
using System.Text;
using System.Data;
using System.Linq;
using System.Reflection;
using System.ComponentModel;
using EvneNex.DB;
using System.Globalization;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization.Json;

namespace LinearMonitorCommons.Model {
    /// <summary>
    /// Nothing here sets NomeTabela, NomeCampoId or the field lists, so a subclass must set them
    /// before calling Salvar.
    /// </summary>
    [Serializable]
    [DataContract]
    public class BaseModel {

        public List<Campo> campos = new List<Campo>();

        /// <summary>
        /// Values as last read from the database. Atualizar writes only fields that also appear
        /// here with a different value. AlimentaValoresCorrentes appends to this list and never
        /// clears it.
        /// </summary>
        public List<Campo> camposCorrentes = new List<Campo>();

        /// <summary>
        /// Salvar treats 0, or the given valorBase, as "not stored yet".
        /// </summary>
        public virtual long Id { get; set; }
        public string NomeTabela { get; set; }
        public string NomeCampoId { get; set; }
        /// <summary>
        /// When true, Incluir and Replace read last_insert_id() on their own connection and return
        /// it; otherwise they return 0.
        /// </summary>
        public bool IdAutoIncrement { get; set; }

        protected long Salvar() {
            return Salvar(this, "");
        }
        protected long Salvar(BaseModel modelo) {
            return Salvar(modelo, "");
        }

        /// <summary>
        /// Works on the model passed in, not necessarily this. An insert returns the generated id
        /// or 0. An update returns Id, or 0 when no field changed.
        /// </summary>
        protected long Salvar(BaseModel modelo, string condicao) {
            if (modelo.Id == 0)
                return modelo.Incluir();
            else
                return modelo.Atualizar(condicao);
        }

        protected long Salvar(BaseModel modelo, string condicao, int valorBase)
        {
            if (modelo.Id == valorBase)
                return modelo.Incluir();
            else
                return modelo.Atualizar(condicao);
        }

        protected long SalvarComReplace(BaseModel modelo) {
            return modelo.Replace();
        }
        /// <summary>
        /// Reads the row the reader is already on, so the caller must have called Read first.
        /// Int16, Int32 and Int64 map to Inteiro. Other columns keep the CLR type name, so String,
        /// DateTime and Decimal match TipoDadoCampo constants, while names such as Boolean or
        /// Double fall to the quoted-text default in ValorFormatado. A failure is logged and not
        /// rethrown, which can leave camposCorrentes partly filled.
        /// </summary>
        protected void AlimentaValoresCorrentes(IDataReader reader) {
            try {
                for (int i = 0; i < reader.FieldCount; i++) {
                    Campo camp = new Campo();
                    camp.Nome = reader.GetName(i);
                    // DBNull becomes null so that ValoresIguais and ValorFormatado see a plain
                    // null.
                    camp.Valor = reader.IsDBNull(i) ? null : reader.GetValue(i);
                    string typeDataName = reader.GetFieldType(i).Name;
                    if (typeDataName == "Int16" || typeDataName == "Int32" || typeDataName == "Int64") {
                        camp.TipoDado = TipoDadoCampo.Inteiro;
                    }
                    else {
                        camp.TipoDado = reader.GetFieldType(i).Name;
                    }
                    camposCorrentes.Add(camp);
                }
            } catch (Exception e) {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
            }
        }


        /// <summary>
        /// Unlike the reader overload, every value is stored as text. ValoresIguais then converts
        /// that text with Convert, so date text is parsed under the current culture. Errors are
        /// rethrown.
        /// </summary>
        protected void AlimentaValoresCorrentes(DataRow row)
        {
            try
            {
                foreach (DataColumn column in row.Table.Columns)
                {
                    Campo camp = new Campo();
                    camp.Nome = column.ColumnName;
                    camp.Valor = row.IsNull(column.ColumnName) ? null : row[column.ColumnName].ToString();
                    string typeDataName = column.DataType.Name;
                    if (typeDataName == "Int16" || typeDataName == "Int32" || typeDataName == "Int64")
                    {
                        camp.TipoDado = TipoDadoCampo.Inteiro;
                    }
                    else
                    {
                        camp.TipoDado = column.DataType.Name;
                    }
                    camposCorrentes.Add(camp);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }



        public static bool TabelaExiste(string nomeTabela) {
            try {
                return LinearMonitorCommons.DB.DBHelper.TabelaExistente(nomeTabela);
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Only errors that escape the private overload land here, such as a failure to open the
        /// connection. With IgnoreErro they are logged together with the query and the method
        /// returns true. A failed command also returns true, because that overload logs it and
        /// reports false, which is ignored here.
        /// </summary>
        public static bool ExecutaQuery(string query, bool IgnoreErro = false) {
            try {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    ExecutaQuery(query, conexao_);
                }
            } catch (Exception e)
            {
                if (IgnoreErro){
                    DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), "Query: " + query);
                }
                else {
                    throw;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns true even when the command itself fails, because the private overload's result
        /// is not checked.
        /// </summary>
        public static bool ExecutaQuery(string query) {
            try {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    ExecutaQuery(query, conexao_);
                }
            } catch (Exception) {
                throw;
            }
            return true;
        }

        /// <summary>
        /// Like the other public overloads, returns true even when the command fails; the failure
        /// is logged by the private overload.
        /// </summary>
        public static bool ExecutaQuery(string query, IDbConnection conexao_) {
            try {
                // The command is disposed here, but the connection belongs to the caller and is
                // left open.
                using (IDbCommand cmd = conexao_.CreateCommand())
                {
                    ExecutaQuery(query, conexao_, cmd);
                    return true;
                }
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// CommandTimeout is in seconds. Errors from opening the connection are logged and then
        /// rethrown.
        /// </summary>
        public static bool ExecutaQuery(string query, int commandTimeout) {
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDbCommand cmd = conexao_.CreateCommand())
                    {
                        cmd.CommandTimeout = commandTimeout;
                        ExecutaQuery(query, conexao_, cmd);
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
            return true;
        }

        /// <summary>
        /// Errors from the command are never thrown from here. Messages about objects or columns
        /// that already exist, are missing, or are duplicated count as success and are not logged,
        /// so schema scripts can be run again. Any other failure is logged and false is returned.
        /// </summary>
        private static bool ExecutaQuery(string query, IDbConnection conexao, IDbCommand cmd) {
            try {
                cmd.CommandText = query;
                cmd.Connection = conexao;
                cmd.ExecuteNonQuery();
            } catch (Exception ex) {
                // Matching is by substring of the exception message. The "yet support" case counts
                // as success only when the query creates a trigger; each of the others counts
                // whatever the statement was.
                if (DBHelper.ExisteTextoString(ex.Message, "yet support") && query.ToLower().IndexOf("create trigger") > -1) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "trigger does")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "duplicate column")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "already exists")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "Can't DROP")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "Duplicate key")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "doesn't exist")) {
                    return true;
                } else if (DBHelper.ExisteTextoString(ex.Message, "Duplicate entry")) {
                    return true;
                }
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }

            return true;
        }

        /// <summary>
        /// The whole result is copied into a DataTable so the returned reader stays usable after
        /// the using blocks close the connection. It comes back already on its first row, so the
        /// caller reads fields directly; calling Read again moves to the second row. It returns
        /// null when there are no rows.
        /// </summary>
        public static IDataReader ExecutaQueryReader(string query) {
            IDataReader ret = null;
            try {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader_ = DBHelper.RecuperaReader(query, conexao_))
                    {
                        DataTable tabela_ = new DataTable();
                        tabela_.Load(reader_);
                        IDataReader copia_ = tabela_.CreateDataReader();
                        if (copia_.Read()) ret = copia_;
                    }
                }
            } catch (Exception e) {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
            return ret;
        }


        public string ToJson() {
            try {
                return ToJson(this);
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// Uses DataContractJsonSerializer, so on [DataContract] types only [DataMember] members
        /// are written, and none of the members declared in BaseModel carry that attribute. The
        /// stream is read back with StreamReader's default UTF-8 decoding, which matches the
        /// serializer's output.
        /// </summary>
        public static string ToJson(object obj) {
            try {
                MemoryStream ms = new MemoryStream();
                DataContractJsonSerializer ser = new DataContractJsonSerializer(obj.GetType());
                ser.WriteObject(ms, obj);
                ms.Position = 0;
                StreamReader sr = new StreamReader(ms);
                return sr.ReadToEnd();
            } catch (Exception) {
                throw;
            }
        }

        /// <summary>
        /// The input string is encoded as UTF-8 before it is read. T must be a type that
        /// DataContractJsonSerializer accepts.
        /// </summary>
        public static T DeserializeJSon<T>(string jsonData) {
            try {
                DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(T));
                MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(jsonData));
                return (T)ser.ReadObject(ms);
            } catch (Exception) {
                throw;
            }
        }

        private long Replace() {
            string query = "";
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    long idGerado_ = 0;
                    using (IDbCommand cmd = conexao_.CreateCommand())
                    {
                        query += string.Format("replace into {0} (", NomeTabela);
                        string campos_ = "";
                        string valores_ = "";
                        foreach (var campo__ in campos)
                        {
                            int indice_ = campos.IndexOf(campo__);
                            bool ultimoDaLista = indice_ == campos.Count - 1 ? true : false;
                            campos_ += string.Format("{0}{1}", campo__.Nome, ultimoDaLista ? "" : ",");
                            valores_ += string.Format("{0}{1}", ValorParametro(cmd, campo__, indice_), ultimoDaLista ? "" : ",");
                        }
                        query += string.Format("{0}) values ({1})", campos_, valores_);

                        if (!ExecutaQuery(query, conexao_, cmd))
                            throw new DataException("Falha ao substituir registro na tabela " + NomeTabela);
                    }
                    // last_insert_id() is kept per connection, so it has to be read on the same
                    // connection that ran the statement.
                    if (IdAutoIncrement) idGerado_ = RecuperaAutoIncrementID(conexao_);
                    return idGerado_;
                }
                    
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }


        /// <summary>
        /// Builds the insert the same way Replace does. A DataException is thrown only when the
        /// private ExecutaQuery reports false. Because that method counts "Duplicate entry" as
        /// success, an insert that hits an existing key does not throw here.
        /// </summary>
        private long Incluir()
        {
            string query = "";
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    long idGerado_ = 0;
                    bool resultado_;
                    using (IDbCommand cmd = conexao_.CreateCommand())
                    {
                        query += string.Format("insert into {0} (", NomeTabela);
                        string campos_ = "";
                        string valores_ = "";
                        foreach (var campo__ in campos)
                        {
                            int indice_ = campos.IndexOf(campo__);
                            bool ultimoDaLista = indice_ == campos.Count - 1 ? true : false;
                            campos_ += string.Format("{0}{1}", campo__.Nome, ultimoDaLista ? "" : ",");
                            valores_ += string.Format("{0}{1}", ValorParametro(cmd, campo__, indice_), ultimoDaLista ? "" : ",");
                        }
                        query += string.Format("{0}) values ({1})", campos_, valores_);

                        resultado_ = ExecutaQuery(query, conexao_, cmd);
                        if (!resultado_)
                            throw new DataException("Falha ao incluir registro na tabela " + NomeTabela);
                    }
                    if (IdAutoIncrement && resultado_) idGerado_ = RecuperaAutoIncrementID(conexao_);
                    return idGerado_;
                }
                    
            }
            catch (Exception)
            {
                throw;
            }
        }


        private long Atualizar(string condicao)
        {
            string query = "";
            string campos_ = "";
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDbCommand cmd = conexao_.CreateCommand())
                    {
                        // Counts only the changed fields, so parameter names run @p0, @p1 and so
                        // on without gaps.
                        int indice_ = 0;
                        query += string.Format("update {0} set ", NomeTabela);
                        foreach (var campo__ in campos)
                        {
                            foreach (var camp in camposCorrentes)
                            {
                                if (camp.Nome == campo__.Nome && !ValoresIguais(camp, campo__))
                                {
                                    campos_ += string.Format("{0}={1},", campo__.Nome, ValorParametro(cmd, campo__, indice_++));
                                    break;
                                }
                            }

                        }

                        if (!string.IsNullOrEmpty(campos_))
                        {

                            // Each entry ends with a comma, so this always strips the last one.
                            if (campos_.EndsWith(","))
                                campos_ = campos_.Substring(0, campos_.Length - 1);

                            // An empty condition targets this model's own row through NomeCampoId
                            // and Id.
                            if (string.IsNullOrEmpty(condicao.Trim()))
                                condicao = string.Format("{0} = {1}", NomeCampoId, Id);

                            query += string.Format("{0} where {1}", campos_, condicao);

                            if (!ExecutaQuery(query, conexao_, cmd))
                                throw new DataException("Falha ao atualizar registro na tabela " + NomeTabela);

                        }
                        else
                        {
                            return 0;
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return Id;
        }

        /// <summary>
        /// Turns a field into SQL literal text according to TipoDado. Inteiro 42 gives 42. A Data
        /// value gives the yyyy-MM-dd text in single quotes. A TimeSpan under DataHora gives
        /// hh:mm:ss in quotes. Decimal text is parsed under the current culture and written
        /// invariantly, so "10,5" under a comma-decimal culture becomes 10.5, and unparsable text
        /// becomes 0. Decimal and SemFormatacao call ToString on Valor, so a null Valor throws
        /// there.
        /// </summary>
        public static string ValorFormatado(Campo campo) {
            string valorFormatado = "";
            try
            {
                switch (campo.TipoDado)
                {
                    case TipoDadoCampo.Inteiro:
                        valorFormatado = Convert.ToString(campo.Valor);
                        break;

                    case TipoDadoCampo.Data:
                        // The format applies only to formattable values; a string Valor is
                        // inserted exactly as it is.
                        valorFormatado = string.Format("{0:yyyy-MM-dd}", campo.Valor);
                        valorFormatado = string.Format("'{0}'", valorFormatado);
                        break;

                    case TipoDadoCampo.DataHora:
                        if (campo.Valor is TimeSpan timeSpanValue)
                        {
                            valorFormatado = timeSpanValue.ToString(@"hh\:mm\:ss");
                        }
                        else
                        {
                            valorFormatado = string.Format("{0:yyyy-MM-dd HH:mm:ss}", campo.Valor);
                        }
                        valorFormatado = string.Format("'{0}'", valorFormatado);
                        break;

                    case TipoDadoCampo.Decimal:
                        decimal valorDecimal;
                        if (decimal.TryParse(campo.Valor.ToString(), out valorDecimal))
                        {
                            valorFormatado = valorDecimal.ToString(CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            valorFormatado = "0";
                        }
                        break;

                    case TipoDadoCampo.SemFormatacao:
                        valorFormatado = campo.Valor.ToString();
                        break;

                    default:
                        // The default case quotes the value and doubles each backslash.
                        valorFormatado = string.Format("'{0}'", campo.Valor);
                        valorFormatado = valorFormatado.Replace("\\", "\\\\");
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
        /// The type of c1, the value as read, chooses the comparison. Convert maps null to 0, to an
        /// empty string or to the minimum date, so null and 0 compare equal for integers, and null
        /// and "" for text.
        /// </summary>
        private bool ValoresIguais(Campo c1, Campo c2) {
            try {
                switch (c1.TipoDado) {
                    case TipoDadoCampo.Inteiro:
                        return Convert.ToInt64(c1.Valor) == Convert.ToInt64(c2.Valor);
                    case TipoDadoCampo.Decimal:
                        return Convert.ToDecimal(c1.Valor) == Convert.ToDecimal(c2.Valor);
                    case TipoDadoCampo.Data:
                    case TipoDadoCampo.DataHora:

                        // A new date given as text counts as unchanged only when it is "null" and
                        // the stored value is null; any other text counts as a change.
                        if (c2.Valor is string valorTexto)
                        {
                            if (valorTexto.Equals("null"))
                                return c1.Valor is null ? true : false;
                            return false;
                        }
                            
                        return Convert.ToDateTime(c1.Valor) == Convert.ToDateTime(c2.Valor);
                    default:
                        return Convert.ToString(c1.Valor) == Convert.ToString(c2.Valor);
                }
            } catch (Exception) {
                throw;
            }
        }

        public static long RecuperaAutoIncrementID(IDbConnection conexao_) {
            long retorno = 0;
            try {
                string sql = "select last_insert_id() as last_id";
                using (IDataReader reader_ = DBHelper.RecuperaReader(sql, conexao_))
                {
                    if (reader_.Read())
                        retorno = reader_.GetInt64(reader_.GetOrdinal("last_id"));
                }
                    
            } catch (Exception e) {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
            return retorno;
        }

        /// <summary>
        /// Date and time come from the server's NOW(). usuario is fixed at 1 and restaurado at 0,
        /// and empresa_ is written into the text as an integer. Failures of the command are logged
        /// by the private overload and not thrown.
        /// </summary>
        public static void Auditoria(string modulo_, string operacao_, string historico_, string csql_, int empresa_) {
            try {
                string nomeComputadorUsuario_ = Environment.MachineName;
                string query_;

                query_ = "Insert auditoria(data, hora, usuario, modulo, operacao, historico, csql, restaurado, empresa, nome_computador)";
                query_ += string.Format(" values(Date_Format(NOW(), '%Y-%m-%d'), Date_Format(NOW(), '%H:%i:%s'), 1, @modulo, @operacao, @historico, @csql, 0, {0}, @nome_computador)"
                                        , empresa_);
                using (IDbConnection conexao_ = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDbCommand cmd = conexao_.CreateCommand())
                    {
                        AdicionaParametro(cmd, "@modulo", modulo_);
                        AdicionaParametro(cmd, "@operacao", operacao_);
                        AdicionaParametro(cmd, "@historico", historico_);
                        AdicionaParametro(cmd, "@csql", csql_);
                        AdicionaParametro(cmd, "@nome_computador", nomeComputadorUsuario_);
                        ExecutaQuery(query_, conexao_, cmd);
                    }
                }
            } catch (Exception) {
                throw;
            }
        }

        private static string ValorParametro(IDbCommand cmd, Campo campo, int indice) {
            string valor;
            switch (campo.TipoDado) {
                case TipoDadoCampo.SemFormatacao:
                    return ValorFormatado(campo);
                case TipoDadoCampo.Inteiro:
                case TipoDadoCampo.Decimal:
                    valor = campo.Valor is bool ? Convert.ToInt32(campo.Valor).ToString() : ValorFormatado(campo);
                    break;
                case TipoDadoCampo.Data:
                case TipoDadoCampo.DataHora:
                    valor = ValorFormatado(campo);
                    valor = valor.Substring(1, valor.Length - 2);
                    break;
                default:
                    valor = Convert.ToString(campo.Valor);
                    break;
            }
            string nome = "@p" + indice;
            AdicionaParametro(cmd, nome, valor);
            return nome;
        }

        private static void AdicionaParametro(IDbCommand cmd, string nome, object valor) {
            IDbDataParameter parametro = cmd.CreateParameter();
            parametro.ParameterName = nome;
            // A null value is sent as an empty string, not as a database NULL.
            parametro.Value = valor ?? "";
            cmd.Parameters.Add(parametro);
        }

    }

    /// <summary>
    /// Only Nome and Valor are serialized, as "name" and "value"; TipoDado is not.
    /// </summary>
    [DataContract]
    public class Campo {
        [DataMember(Name = "name")]
        public string Nome { get; set; }
        [DataMember(Name = "value")]
        public object Valor { get; set; }

        public string TipoDado { get; set; }

        public Campo() {

        }

        public Campo(string nome, object valor, string tipoDado) {
            this.Nome = nome;
            this.Valor = valor;
            // An empty or null type defaults to Texto.
            this.TipoDado = string.IsNullOrEmpty(tipoDado) ? TipoDadoCampo.Texto : tipoDado;
        }

        public Campo(string nome, object valor) : this(nome, valor, "") { }
    }

    /// <summary>
    /// The constants are compared as strings. Texto, DataHora and Decimal equal the CLR type names,
    /// so AlimentaValoresCorrentes's fallback lands on them directly.
    /// </summary>
    public class TipoDadoCampo
    {
        public const string Texto = "String";
        public const string Inteiro = "Integer";
        public const string Data = "Date";
        public const string DataHora = "DateTime";
        public const string Decimal = "Decimal";
        public const string SemFormatacao = "null";
    }

    /// <summary>
    /// Each member is a single bit, so one long can hold several groups at once, for example
    /// Concilia | Delivery.
    /// </summary>
    [Flags]
    public enum GrupoProcessamento : long {
        [Description("DorvaTro")] DorvaTro = 1 << 0,
        [Description("Concilia")] Concilia = 1 << 1,
        [Description("Carga Centralizada")] CargaCentralizada = 1 << 2,
        [Description("Scanntech")] Scanntech = 1 << 3,
        [Description("WMS Quebec")] WmsQuebec = 1 << 4,
        [Description("VIP Commerce")] VipCommerce = 1 << 5,
        [Description("Delivery")] Delivery = 1 << 6,
        [Description("LeCupon")] LeCupon = 1 << 7,
        [Description("I2 ECommerce")] I2Ecommerce = 1 << 8,
        [Description("Scudra")] Scudra = 1 << 9,
        [Description("WSLinear")] WsLinear = 1 << 10,
        [Description("SiteMercado / Ifood")] SiteMercadoIfood = 1 << 11,
        [Description("Demander")] Demander = 1 << 12,
        [Description("Fechamento Diário")] FechamentoDiario = 1 << 13,
        [Description("Merca Fácil")] MercaFacil = 1 << 14,
        [Description("PlugBoleto")] PlugBoleto = 1 << 15,
        [Description("Integração E-Commerce Linear [XML]")] IntegracaoEcommerceLinear = 1 << 16,
        [Description("Cresce Vendas")] CresceVendas = 1 << 17,
        [Description("iDever")] iDever = 1 << 18,
        [Description("POSControle")] POSControle = 1 << 19,
        [Description("Interno")] Interno = 1 << 20,
        [Description("Manutenção")] Manutencao = 1 << 21,
        [Description("SGWeb")] SGWeb = 1 << 22,
        [Description("Integrações")] Integracoes = 1 << 23,
    }

    public static class GrupoProcessamentoHelper {
        public static int Id(this GrupoProcessamento grupo) {
            // x & (x - 1) is nonzero when more than one bit is set, so a combination returns -1.
            if ((((long)grupo & ((long)grupo - 1)) != 0))
                return -1;
            // Gives the bit's 1-based position: Concilia = 2 gives log2(2) + 1 = 2, and Delivery =
            // 64 gives 7.
            return (int)(Math.Log((long)grupo, 2) + 1);
        }

        public static List<GrupoProcessamento> RetornaGrupos(this GrupoProcessamento grupoProcessamentos) {
            // Keeps the values from EnumHelper.ListarTodos whose bits are all set in the
            // combination.
            return EnumHelper.ListarTodos<GrupoProcessamento>().Where(grupo => grupoProcessamentos.HasFlag(grupo)).ToList();
        }
    }

    [DataContract]
    public class LogErro
    {
        [DataMember(Name = "number")]
        public string NumeroErro { get; set; }
        [DataMember(Name = "description")]
        public string Descricao { get; set; }
        [DataMember(Name = "line")]
        public long Linha { get; set; }
        [DataMember(Name = "class_description")]
        public string Modulo { get; set; }
        [DataMember(Name = "method_description")]
        public string Rotina { get; set; }

        [DataMember(Name = "error_at")]
        public string DataErro { get; set; }

        /// <summary>
        /// Reads up to 1000 error-log rows from the 48 hours before Helper.DataSistema(). The date
        /// test narrows by day and the concatenated test applies the exact cutoff. Rows are sorted
        /// by date ascending, then by time descending. A failure is written with
        /// TrataErro.EscreverLog, and the rows collected so far are returned.
        /// </summary>
        public static List<LogErro> Consolidados() {
            List<LogErro> erros = new List<Model.LogErro>();
            try
            {
                using (IDbConnection conexao_ = DBHelper.ConexaoBD())
                {
                    DateTime dataDeBusca = Helper.DataSistema().AddHours(-48);

                    string query_ = "";
                    query_ += " select numero, descricao, linha, modulo,rotina,concat(data, ' ', hora) as data_erro ";
                    query_ += " from logerro ";
                    query_ += string.Format(" where data >=  '{0}' and concat(data, ' ', hora) >=  '{1}'", Helper.FormataData(dataDeBusca), Helper.FormataData(dataDeBusca, DataFormato.MysqlDataHora));



                    // Seleciona os registros para o log
                    query_ += " order by data,hora desc limit 1000";

                    using (IDataReader dr = DBHelper.RecuperaReader(query_, conexao_))
                    {

                        while (dr.Read())
                        {
                            LogErro log = new LogErro();
                            log.NumeroErro = dr.GetString(dr.GetOrdinal("numero"));
                            log.Descricao = dr.GetString(dr.GetOrdinal("descricao"));
                            // The line is converted through Int32 before it is stored in the long
                            // property.
                            log.Linha = Convert.ToInt32(dr.GetValue(dr.GetOrdinal("linha")));
                            log.Modulo = dr.GetString(dr.GetOrdinal("modulo"));
                            log.Rotina = dr.GetString(dr.GetOrdinal("rotina"));
                            // The concatenated date and time text is parsed and then formatted
                            // again under the current culture.
                            log.DataErro = DateTime
                                            .Parse(dr.GetString(dr.GetOrdinal("data_erro")))
                                            .ToString();

                            erros.Add(log);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TrataErro.EscreverLog("Ocorreu um erro ao enviar os registros da logerro: " + ex.Message);
            }

            return erros;
        }
    }
    public class ParametroBusca {
        public string Nome { get; set; }
        public string Valor { get; set; }
        public string Operador { get; set; }
    }
}
