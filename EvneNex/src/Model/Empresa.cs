/*
 * Maps rows of the empresa, st_motivocancelamentopdv and usuario tables into BaseModel objects and
 * answers lookups on them. Each model class follows the same path. A public finder builds a SQL
 * string, and LocalizarPorQuery opens a connection on BancoConexao.velrivel and a reader through
 * DBHelper. A private Construir method then reads every row into a new object, finishing each one
 * with AlimentaValoresCorrentes. The Construir and LocalizarPorQuery methods log through
 * DBHelper.TrataErroLog, and most of them rethrow, while the public finders usually turn
 * exceptions into null. Usuario adds a password comparison and an operator permission check on top
 * of its lookup.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using System.Linq;
using EvneNex.DB;

namespace EvneNex.Model
{
    /// <summary>
    /// Company record whose constructor sets the table name, key column and key mode used by the
    /// BaseModel base for the empresa table.
    /// </summary>
    public class Empresa : BaseModel
    {
        /// <summary>
        /// DataMember names pair each property with a column name, but ConstruirEmpresa reads by
        /// its own column names, and some of these differ; IE, for instance, is read from
        /// emp_inscestadual, not emp_ie.
        /// </summary>
        [DataMember(Name = "emp_csc")] public String CSC { get; set; }

        [DataMember(Name = "emp_razao")] public String emp_razao { get; set; }

        [DataMember(Name = "CERT_Tipo")] public int CERT_Tipo { get; set; }

        [DataMember(Name = "emp_idtoken")] public int IDToken { get; set; }

        [DataMember(Name = "CERT_Serial")] public String CERT_Serial { get; set; }

        [DataMember(Name = "emp_cgc")] public String CNPJ { get; set; }

        [DataMember(Name = "emp_ie")] public String IE { get; set; }

        [DataMember(Name = "emp_uf")] public String UF { get; set; }
        [DataMember(Name = "emp_cidadeibge")] public String CidadeIBGE { get; set; }

        [DataMember(Name = "emp_ufibge")] public Int32 UF_IBGE { get; set; }

        [DataMember(Name = "emp_codigo")] public String Emp_Codigo { get; set; }

        [DataMember(Name = "cer_pass")] public String CERT_PASS { get; set; }

        /// <summary>
        /// Raw certificate bytes from empresa_cert.cer_a1; they stay null when the left join finds
        /// no certificate row or the query did not select the column.
        /// </summary>
        [DataMember(Name = "cer_a1")] public byte[] CER_A1 { get; set; }

        [DataMember(Name = "emp_endereco")] public String emp_endereco { get; set; }

        [DataMember(Name = "emp_numero")] public String emp_numero { get; set; }

        [DataMember(Name = "emp_bairro")] public String emp_bairro { get; set; }

        [DataMember(Name = "emp_cidade")] public String emp_cidade { get; set; }

        [DataMember(Name = "emp_cep")] public String emp_cep { get; set; }

        [DataMember(Name = "emp_fantasia")] public String emp_fantasia { get; set; }

        [DataMember(Name = "emp_regime")] public Int32 emp_regime { get; set; }


        /// <summary>
        /// Every finder below relies on this constructor for each row object, so the table, the key
        /// column and the non-auto-increment key are set on every loaded Empresa.
        /// </summary>
        public Empresa()
        {
            NomeTabela = "empresa";
            NomeCampoId = "emp_codigo";
            IdAutoIncrement = false;
        }

        /// <summary>
        /// Finds the active head company, where emp_matriz = 1 and emp_ativa = 1. Only an exception
        /// triggers the fallback to code 1; a query that runs but matches nothing returns null
        /// straight away. The fallback passes ExecutarThrow true so that its own failure reaches
        /// the inner catch, which returns null.
        /// </summary>
        public static Empresa Matriz()
        {
            try
            {
                return LocalizarPorQuery("select * from empresa where emp_matriz = 1 and emp_ativa = 1").FirstOrDefault();
            }
            catch (Exception)
            {
                try
                {
                    return LocalizarPorCodigo(1, true);
                }
                catch (Exception)
                {
                    return null;
                }                
            }
        }

        /// <summary>
        /// Lists every company with its certificate columns from the left join, ordered by code. A
        /// positive limit appends a SQL limit clause; limit 5, for example, gives "... order by
        /// e.emp_codigo limit 5", while zero or a negative value adds nothing. Any failure, already
        /// logged by LocalizarPorQuery, becomes null, so callers must tell null apart from an empty
        /// list.
        /// </summary>
        public static List<Empresa> Todos(int limit = 0)
        {
            try
            {
                // CERT_Tipo and CERT_Serial come back as constant columns rather than stored
                // values. emp_razao and emp_inscestadual are selected twice; ConstruirEmpresa
                // looks columns up by name, so the repeats do not shift any field.
                string query = "select e.emp_codigo, e.emp_endereco, e.emp_numero, e.emp_bairro, e.emp_cidade, e.emp_cep, e.emp_razao, e.emp_cgc, e.emp_razao, e.emp_uf, e.emp_csc, e.emp_idtoken, ec.cer_pass, ec.cer_a1, ";
                query += "0 as CERT_Tipo,'0000000' as CERT_Serial, e.emp_inscestadual, e.emp_ufibge, e.emp_inscestadual, e.emp_cidadeibge, e.emp_fantasia, e.emp_regime from empresa e ";
                query += "left join empresa_cert ec on ec.emp_codigo = e.emp_codigo order by e.emp_codigo";

                if (limit > 0)
                    query += " limit " + limit;

                return LocalizarPorQuery(query);
            }
            catch
            {
                return null;
            }
        }

        public static Empresa LocalizarPorCodigo(long codigo, bool ExecutarThrow = false)
        {
            try
            {
                return LocalizarPorQuery(
                    "select e.emp_codigo, e.emp_endereco, e.emp_numero, e.emp_bairro, e.emp_cidade, e.emp_cep, e.emp_razao, e.emp_cgc, e.emp_razao, e.emp_uf, e.emp_csc, e.emp_idtoken, ec.cer_pass, ec.cer_a1, " +
                    "0 as CERT_Tipo,'0000000' as CERT_Serial, e.emp_inscestadual, e.emp_ufibge, e.emp_inscestadual, e.emp_cidadeibge, e.emp_fantasia, e.emp_regime from empresa e " +
                    "left join empresa_cert ec on ec.emp_codigo = e.emp_codigo " +
                    "where e.emp_codigo = " + codigo.ToString()).FirstOrDefault();
            }
            catch (Exception)
            {
                if (ExecutarThrow)
                    throw;
                return null;
            }
        }

        /// <summary>
        /// Matches the exact text stored in emp_cgc, so the CNPJ must be passed in the same format
        /// as it is stored.
        /// </summary>
        public static Empresa LocalizarPorCNPJ(string cnpj, bool ExecutarThrow = false)
        {
            try
            {
                // Doubles backslashes and single quotes before the value goes inside the quoted
                // literal; 12'34, for example, becomes 12''34. A null cnpj stays null and
                // interpolates as an empty string, so the query then matches emp_cgc = ''.
                var cnpjSeguro = cnpj?.Replace("\\", "\\\\").Replace("'", "''");
                return LocalizarPorQuery(
                    "select e.emp_codigo, e.emp_endereco, e.emp_numero, e.emp_bairro, e.emp_cidade, e.emp_cep, e.emp_razao, e.emp_cgc, e.emp_razao, e.emp_uf, e.emp_csc, e.emp_idtoken, ec.cer_pass, ec.cer_a1, " +
                    "0 as CERT_Tipo,'0000000' as CERT_Serial, e.emp_inscestadual, e.emp_ufibge, e.emp_inscestadual, e.emp_cidadeibge, e.emp_fantasia, e.emp_regime from empresa e " +
                    "left join empresa_cert ec on ec.emp_codigo = e.emp_codigo " +
                    $"where e.emp_cgc = '{cnpjSeguro}'").FirstOrDefault();
            }
            catch (Exception)
            {
                if (ExecutarThrow)
                    throw;
                return null;
            }
        }

        /// <summary>
        /// Shared entry point for every Empresa finder: it runs any SQL text on the velrivel
        /// connection and maps all rows. The nested using blocks dispose the reader before the
        /// connection. Errors are logged here with this method as context and then rethrown, so
        /// callers that catch them receive an error that is already logged.
        /// </summary>
        public static List<Empresa> LocalizarPorQuery(String query)
        {
            List<Empresa> empresas = new List<Empresa>();

            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(query, conn))
                    {
                        empresas = ConstruirEmpresa(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return empresas;
        }

        /// <summary>
        /// Reads only emp_cgc for a code and returns an empty string when no row matches. The
        /// integer is embedded inside quotes in the SQL. Exceptions propagate unchanged and are not
        /// logged here.
        /// </summary>
        public static String ObterCnpj(int codigoEmpresa)
        {
            string retorno = String.Empty;
            try
            {
                var strSQL = $"select emp_cgc from empresa where emp_codigo = '{codigoEmpresa}'";

                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(strSQL, conn))
                    {
                        if (reader.Read())
                        {
                            retorno = DBHelper.RecuperaCampoReader(reader, "emp_cgc");
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            return retorno;
        }

        /// <summary>
        /// Builds one Empresa per row. Each column is read only when ColunaExisteReader reports it,
        /// so narrower selects such as the select * in Matriz still map whatever columns exist.
        /// Only cer_pass is checked for database null; a null in any other present column makes
        /// GetString or GetInt32 throw, which is logged and rethrown and fails the whole list.
        /// </summary>
        private static List<Empresa> ConstruirEmpresa(IDataReader reader)
        {
            List<Empresa> empresas = new List<Empresa>();

            try
            {
                while (reader.Read())
                {
                    Empresa empresa = new Empresa();

                    if (DBHelper.ColunaExisteReader(reader, "emp_codigo"))
                        empresa.Emp_Codigo = reader.GetString(reader.GetOrdinal("emp_codigo"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_razao"))
                        empresa.emp_razao = reader.GetString(reader.GetOrdinal("emp_razao"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_csc"))
                        empresa.CSC = reader.GetString(reader.GetOrdinal("emp_csc"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_idtoken"))
                        empresa.IDToken = reader.GetInt32(reader.GetOrdinal("emp_idtoken"));

                    if (DBHelper.ColunaExisteReader(reader, "CERT_serial"))
                        empresa.CERT_Serial = reader.GetString(reader.GetOrdinal("CERT_serial"));

                    // CERT_Tipo is set to 0 for every row, whatever the selected column holds.
                    empresa.CERT_Tipo = 0;

                    if (DBHelper.ColunaExisteReader(reader, "emp_cgc"))
                        empresa.CNPJ = reader.GetString(reader.GetOrdinal("emp_cgc"));

                    // Id is derived from the string already read into Emp_Codigo, so this step
                    // must come after that read. For example, "15" gives Id 15, and non-numeric
                    // text makes Convert throw.
                    if (DBHelper.ColunaExisteReader(reader, "emp_codigo"))
                        empresa.Id = Convert.ToInt32(empresa.Emp_Codigo);

                    

                    if (DBHelper.ColunaExisteReader(reader, "emp_uf"))
                        empresa.UF = reader.GetString(reader.GetOrdinal("emp_uf"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_ufibge"))
                        empresa.UF_IBGE = reader.GetInt32(reader.GetOrdinal("emp_ufibge"));

                    // IE is filled from emp_inscestadual, the column that the finders select.
                    if (DBHelper.ColunaExisteReader(reader, "emp_inscestadual"))
                        empresa.IE = reader.GetString(reader.GetOrdinal("emp_inscestadual"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_cidadeibge"))
                        empresa.CidadeIBGE = reader.GetString(reader.GetOrdinal("emp_cidadeibge"));

                    if (DBHelper.ColunaExisteReader(reader, "emp_endereco"))
                        empresa.emp_endereco = reader.GetString(reader.GetOrdinal("emp_endereco"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_numero"))
                        empresa.emp_numero = reader.GetString(reader.GetOrdinal("emp_numero"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_bairro"))
                        empresa.emp_bairro = reader.GetString(reader.GetOrdinal("emp_bairro"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_cidade"))
                        empresa.emp_cidade = reader.GetString(reader.GetOrdinal("emp_cidade"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_cep"))
                        empresa.emp_cep = reader.GetString(reader.GetOrdinal("emp_cep"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_fantasia"))
                        empresa.emp_fantasia = reader.GetString(reader.GetOrdinal("emp_fantasia"));
                    if (DBHelper.ColunaExisteReader(reader, "emp_regime"))
                        empresa.emp_regime = reader.GetInt32(reader.GetOrdinal("emp_regime"));


                    if (DBHelper.ColunaExisteReader(reader, "cer_pass") && !reader.IsDBNull(reader.GetOrdinal("cer_pass")))
                        empresa.CERT_PASS = reader.GetString(reader.GetOrdinal("cer_pass"));

                    // reader["cer_a1"] throws when the query did not select that column, and the
                    // empty catch then leaves CER_A1 null.
                    try
                    {
                        var _cerA1 = reader["cer_a1"];
                        if (_cerA1 != DBNull.Value)
                            empresa.CER_A1 = (byte[])_cerA1;
                    }
                    catch
                    {}
                    // Called once per row, after every property is set and before the object is
                    // added to the list.
                    empresa.AlimentaValoresCorrentes(reader);
                    empresas.Add(empresa);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return empresas;
        }

    }

    public class FileParameter
    {
        public string File { get; set; }

        public string FileName { get; set; }

        public string ContentType { get; set; }
    }

    public class WSFiles
    {
        public List<FileParameter> Files { get; set; }

        /// <summary>
        /// Starts Files as an empty list so callers can add files without checking for null.
        /// </summary>
        public WSFiles()
        {
            List<FileParameter> Arquivos = new List<FileParameter>();

            Files = Arquivos;
        }
    }

    /// <summary>
    /// Cancellation reason lookup on st_motivocancelamentopdv, keyed by tab_cod without
    /// auto-increment.
    /// </summary>
    public class MotivoCancelamentoRV : BaseModel
    {
        [DataMember(Name = "tab_cod")] public int Code { get; set; }

        [DataMember(Name = "tab_desc")] public string Description { get; set; }

        public MotivoCancelamentoRV()
        {
            NomeTabela = "st_motivocancelamentopdv";
            NomeCampoId = "tab_cod";
            IdAutoIncrement = false;
        }

        public static List<MotivoCancelamentoRV> Todos(int limit = 0)
        {
            try
            {
                string query = "select st.tab_cod, st.tab_desc from st_motivocancelamentopdv st order by st.tab_desc ";

                if (limit > 0)
                    query += " limit " + limit;

                return LocalizarPorQuery(query);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the first reason with the given code, or null when none match or the query
        /// fails.
        /// </summary>
        public static MotivoCancelamentoRV LocalizarPorCodigo(long codigo)
        {
            try
            {
                return LocalizarPorQuery(
                    "select st.tab_cod, st.tab_desc from st_motivocancelamentopdv st" +
                    $" where st.tab_cod = {codigo}").FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Unlike Empresa.LocalizarPorQuery, this rethrows without logging; errors during mapping
        /// are logged inside ConstruirMotivos instead.
        /// </summary>
        public static List<MotivoCancelamentoRV> LocalizarPorQuery(string query)
        {
            List<MotivoCancelamentoRV> motivos = new List<MotivoCancelamentoRV>();

            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(query, conn))
                    {
                        motivos = ConstruirMotivos(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return motivos;
        }

        /// <summary>
        /// Mapping errors are logged and swallowed, so the method returns the reasons read before
        /// the failing row instead of throwing; a null tab_desc, for instance, ends the list at
        /// that row.
        /// </summary>
        private static List<MotivoCancelamentoRV> ConstruirMotivos(IDataReader reader)
        {
            List<MotivoCancelamentoRV> motivos = new List<MotivoCancelamentoRV>();
            try
            {
                while (reader.Read())
                {
                    MotivoCancelamentoRV motivo = new MotivoCancelamentoRV();
                    motivo.Code = reader.GetInt32(reader.GetOrdinal("tab_cod"));
                    motivo.Description = reader.GetString(reader.GetOrdinal("tab_desc"));
                    motivo.AlimentaValoresCorrentes(reader);
                    motivos.Add(motivo);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return motivos;
        }
    }
    /// <summary>
    /// Holds a name, a value and an operator as plain strings.
    /// </summary>
    public class ParametroBusca
    {
        public string Nome { get; set; }
        public string Valor { get; set; }
        public string Operador { get; set; }

    }
    /// <summary>
    /// User record on table usuario, keyed by us_cod without auto-increment.
    /// </summary>
    public class Usuario : BaseModel
    {
        [DataMember(Name = "us_cod")] public int Code { get; set; }

        [DataMember(Name = "us_nome")] public string Name { get; set; }

        [DataMember(Name = "us_sigla")] public string Abbreviation { get; set; }

        [DataMember(Name = "us_senha")] public string Password { get; set; }

        [DataMember(Name = "operador")] public int CodeOperator { get; set; }

        public Usuario()
        {
            NomeTabela = "usuario";
            NomeCampoId = "us_cod";
            IdAutoIncrement = false;
        }

        public static List<Usuario> Todos(int limit = 0)
        {
            try
            {
                string query = "select u.us_cod, u.us_nome, u.us_sigla, u.us_senha, u.operador from usuario u where u.ativo <> 2 order by u.us_nome ";

                if (limit > 0)
                    query += " limit " + limit;

                return LocalizarPorQuery(query);
            }
            catch (Exception)
            {
                return null;
            }
        }

        public static Usuario LocalizarPorCodigo(long codigo)
        {
            try
            {
                return LocalizarPorQuery(
                    "select u.us_cod, u.us_nome, u.us_sigla, u.us_senha, u.operador from usuario u " +
                    $" where u.ativo <> 2 and u.us_cod = {codigo}").FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Logs and rethrows like the Empresa version. ConstruirUsuarios swallows its own errors,
        /// though, so mapping failures come back as a shorter list rather than an exception.
        /// </summary>
        public static List<Usuario> LocalizarPorQuery(string query)
        {
            List<Usuario> Usuarios = new List<Usuario>();

            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(query, conn))
                    {
                        Usuarios = ConstruirUsuarios(reader);
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return Usuarios;
        }

        /// <summary>
        /// Checks a typed password against the stored us_senha by transforming it the same way and
        /// comparing the strings exactly. Each character code is shifted up by 71 and turned into
        /// one code page 1252 byte; 'A' (65), for example, becomes byte 136. A character above code
        /// 184 pushes the value past 255, so Convert.ToByte throws and the catch returns false. An
        /// unknown user, a null pwd_ or a null stored password also ends in false.
        /// </summary>
        public static bool SenhaValida(int userId, string pwd_)
        {

            try
            {

                Usuario User = Usuario.LocalizarPorCodigo(userId);

                string nPwd = "";
                for (int i = 0; i < pwd_.Length; i++)
                {
                    int wPos = pwd_[i] + 71;
                    nPwd += System.Text.Encoding.GetEncoding(1252).GetString(new byte[] { Convert.ToByte(wPos) }); // Windows ANSI, as the passwords were stored
                }
                return (User != null && User.Password.Equals(nPwd));
            }
            catch (Exception)
            {
                return false;
            }

        }

        // Cancelamento de cupom
        private enum StatusOperador
        {
            /// <summary>
            /// ValidaOperador returns these values as plain integers 0, 1 and 2.
            /// </summary>
            SemVinculo = 0,
            SemCancelamentoCupom,
            Autorizado
        }

        /// <summary>
        /// Returns 0 when the user is not found or has no linked operator code, 1 when
        /// UserAccessCancelationSale denies the operator, and 2 when it allows it. There is no
        /// catch here, so an exception from the lookup or the permission check reaches the caller.
        /// </summary>
        public static int ValidaOperador(int userId)
        {
            Usuario User = LocalizarPorCodigo(userId);

            if (User == null || User.CodeOperator == 0)
                return Convert.ToInt32(StatusOperador.SemVinculo);
            else
                if (!UserAccessCancelationSale(User.CodeOperator))
                return Convert.ToInt32(StatusOperador.SemCancelamentoCupom);
            else
                return Convert.ToInt32(StatusOperador.Autorizado);
        }

        /// <summary>
        /// Reads all five columns without null checks; when a row fails, it is logged and the users
        /// read before it are returned.
        /// </summary>
        private static List<Usuario> ConstruirUsuarios(IDataReader reader)
        {
            List<Usuario> usuarios = new List<Usuario>();

            try
            {
                while (reader.Read())
                {
                    Usuario usuario = new Usuario();

                    usuario.Code = reader.GetInt32(reader.GetOrdinal("us_cod"));
                    usuario.Name = reader.GetString(reader.GetOrdinal("us_nome"));
                    usuario.Abbreviation = reader.GetString(reader.GetOrdinal("us_sigla"));
                    usuario.Password = reader.GetString(reader.GetOrdinal("us_senha"));
                    usuario.CodeOperator = reader.GetInt32(reader.GetOrdinal("operador"));

                    usuario.AlimentaValoresCorrentes(reader);
                    usuarios.Add(usuario);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return usuarios;
        }

        /// <summary>
        /// Asks DBHelper.LerNome for the seventh character of the operador row's permissao string
        /// (SQL mid, counting from 1) where numero matches, passing "N" as the last argument. The
        /// result, converted to int, must equal 1, so a permissao whose seventh character is 1
        /// grants access.
        /// </summary>
        private static bool UserAccessCancelationSale(int codeOperator)
        {
            return Convert.ToInt32(DBHelper.LerNome("operador", $"numero = {codeOperator}", "mid(permissao, 7, 1) as acesso", "N")) == 1;
        }
    }
}
