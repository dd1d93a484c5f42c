/*
 * Wraps MySql.Data access for the rest of the program. It opens pooled connections from the
 * repository's ini settings or from explicit parameters, and it runs text commands and readers. It
 * also creates, drops, re-passwords and grants MySQL accounts across comma-separated host lists,
 * checks tables, columns and procedures through the in-memory MShemaMySQL.ListShema cache before
 * asking information_schema, and writes error rows while skipping repeats within the same day.
 * State shared across calls is the _pooling open counter, which periodically clears all pools, the
 * per-day _listaLogErro list, and dataHoraUltimaConexao. That last value throttles the
 * killProcessMonitor call made after each connection opened by parameters or ini, and the call
 * happens only after ProcedureKillConexaoMonitor has installed the procedure.
 */
using Pelrivio.Seguranca.Net.Classes;
using static Pelrivio.Seguranca.Net.Enums;
using Pelrivio.Seguranca.Net.Models;
using static Pelrivio.Seguranca.Net.Models.MGlobal;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    internal class ControllerHelper
    {
        #region variaveis
        /// <summary>
        /// Day stamp for the error-log repeat list. SalvarLogErro discards the list whenever this
        /// date differs from today, and the year-1 start value makes the first call begin with an
        /// empty list.
        /// </summary>
        private static DateTime _dataAuxiliarLogErro = new DateTime(1, 1, 1);
        /// <summary>
        /// Errors already inserted today, matched case-insensitively on number, description, module
        /// and routine. An entry is added only after a successful insert, so an error whose insert
        /// failed is tried again on its next report.
        /// </summary>
        private static List<MLogErro> _listaLogErro { get; set; }
        /// <summary>
        /// Server time of the last killProcessMonitor run in ExecutaProcedures. A year of 1 means
        /// it has not run yet in this process.
        /// </summary>
        private static DateTime dataHoraUltimaConexao { get; set; } = new DateTime(1, 1, 1);
        /// <summary>
        /// Host used when a caller gives no host list. In MySQL account names "%" matches any
        /// client host.
        /// </summary>
        private const string _localCriacaoUsuario = "%";
        /// <summary>
        /// Privilege list granted on MySQL 8 when no privilege type is given; older servers get
        /// "all privileges" instead. The trailing space keeps it apart from the " on ..." text
        /// appended after it.
        /// </summary>
        private const string _permissoesMysql8 = "CREATE ROUTINE, CREATE, ALTER ROUTINE, ALTER, SHOW VIEW, SHOW DATABASES, SELECT, " +
            "PROCESS, EXECUTE, CREATE TABLESPACE, CREATE TEMPORARY TABLES, CREATE VIEW, DELETE, DROP, EVENT, INDEX, INSERT, REFERENCES, TRIGGER, UPDATE, " +
            "CREATE USER, FILE, LOCK TABLES, RELOAD, REPLICATION CLIENT, REPLICATION SLAVE, SHUTDOWN, SUPER ";
        /// <summary>
        /// Number of ConectaMysqlData calls since the last pool clear. Reaching 400 clears every
        /// pool and resets it to 0, and the timeout retry sets it to 401 to force that clear.
        /// </summary>
        private static int _pooling { get; set; }
        #endregion variaveis

        #region Conexao
        /// <summary>
        /// Connects to the database that bancoConexao_ maps to, using the server, port and admin
        /// user from the ini. The result is null when ConectaMysqlData fails, and callers pass it
        /// on to methods that treat null as "not connected".
        /// </summary>
        public static MySqlConnection InstanciaConexao(BancoConexao bancoConexao_ = Enums.BancoConexao.velrivel)
        {
            mConexao mConexao = new mConexao
            {
                Servidor = ControllerRepositorio.Ini.Servidor,
                NomeBanco = ControllerUtil.RecuperaNomeBancoCorrente(bancoConexao_),
                PortaBanco = ControllerRepositorio.Ini.PortaBanco,
                Usuario = ControllerRepositorio.Ini.UsuarioADM,
                Senha = ControllerRepositorio.Ini.SenhaADM
            };

            return ConectaMysqlData(mConexao);
        }

        /// <summary>
        /// Reports whether the server accepts the admin credentials chosen by RecuperaDadosADM. It
        /// opens a connection with a 30-second timeout, disposes it at once, and returns true only
        /// when the open succeeded. Failures are not logged.
        /// </summary>
        public static bool TestarConexaoporParametro(string servidor_, string nomeBanco_, string porta_, bool linearCloud_, bool bBeltaroOs_ = false)
        {
            bool connected = false;

            // Credentials depend on the cloud and BeltaroOS flags instead of the ini admin user
            // used by InstanciaConexao.
            var Parametros = ControllerRepositorio.RecuperaDadosADM(linearCloud_, bBeltaroOs_);

            mConexao mConexao = new mConexao
            {
                Servidor = servidor_,
                NomeBanco = nomeBanco_,
                PortaBanco = porta_,
                Usuario = Parametros.Usuario,
                Senha = Parametros.Senha,
                TesteConexao = true
            };


            // A null result is allowed inside using, and disposing an opened pooled connection
            // hands it back to the pool.
            using (MySqlConnection conexao = ConectaMysqlDataTesteConexao(mConexao))
            {
                connected = (conexao != null);
            }

            return connected;
        }
        #endregion

        #region reader
        /// <summary>
        /// Runs a text query and hands back an open reader that the caller must dispose; the
        /// connection can carry no other command until then. Null comes back when the connection is
        /// missing or closed, or when execution throws, and the exception is logged.
        /// </summary>
        public static MySqlDataReader RecuperaReader(string query_, MySqlConnection conexao_, int timeOut_ = -1)
        {
            MySqlDataReader dr = null;

            if (conexao_ == null || !(conexao_.State == ConnectionState.Open)) return null;

            try
            {
                using (MySqlCommand comando = conexao_.CreateCommand())
                {
                    comando.CommandType = CommandType.Text;
                    comando.CommandText = query_;

                    // Example: a timeOut_ of 30 gives a 30-second command timeout, and the default
                    // -1 gives 999 seconds.
                    if (timeOut_ != -1)
                        comando.CommandTimeout = timeOut_;
                    else
                        comando.CommandTimeout = 999;

                    comando.Connection = conexao_;

                    dr = comando.ExecuteReader();
                }
            }
            catch (Exception ex_)
            {
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
            }

            return dr;
        }

        #endregion reader

        #region usuario

        /// <summary>
        /// Looks up the account in mysql.user through a connection to the mysql database. With
        /// host_ empty any host row matches, so ("app", null) is true if "app" exists anywhere,
        /// while ("app", "%") needs the exact '%' row. Any failure, including a null reader, gives
        /// false.
        /// </summary>
        public static bool ExisteUsuario(String usuario_, String host_ = null)
        {
            bool retorno = false;

            try
            {
                StringBuilder query = new StringBuilder("select user from user where user = '" + EscapaValor(usuario_) + "' ");
                if (!String.IsNullOrEmpty(host_))
                    query.Append(" and host = '" + EscapaValor(host_) + "'");

                using (var conexao = InstanciaConexao(BancoConexao.mysql))
                {
                    using (MySqlDataReader dr = ControllerHelper.RecuperaReader(query.ToString(), conexao))
                    {
                        // A null reader from a closed connection or a failed query counts as "user
                        // not found".
                        retorno = dr != null && dr.Read();
                    }
                }
            }
            catch (Exception ex_)
            {
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
                retorno = false;
            }

            return retorno;
        }

        /// <summary>
        /// Changes the account password; under the LinearCloud or LinearOS ini flags it does
        /// nothing and reports true. MySQL 8 gets ALTER USER with caching_sha2_password. Older
        /// servers have the mysql.user row updated through PASSWORD(), which needs the following
        /// flush privileges to take effect. True means both statements were issued; their
        /// ExecutadocomExito flags are not read.
        /// </summary>
        public static bool AlterarSenhaUsuario(String usuario, String senha, String host)
        {
            if (ControllerRepositorio.Ini.LinearCloud) return true;

            if (ControllerRepositorio.Ini.LinearOS) return true;

            try
            {
                var query = new StringBuilder();
                if (ControllerRepositorio.VersaoMysql == 8)
                    query.Append("alter user '" + EscapaValor(usuario) + "'@'" + EscapaValor(host) + "' identified with caching_sha2_password by '" + EscapaValor(senha) + "';");
                else
                    query.Append("update user set password=password('" + EscapaValor(senha) + "') where user = '" + EscapaValor(usuario) + "' and host = '" + EscapaValor(host) + "'");

                using (var conexao = InstanciaConexao(BancoConexao.mysql))
                {
                    ExecutaInstrucaoSQL(query.ToString(), conexao);
                    ExecutaInstrucaoSQL("flush privileges", conexao);
                    return true;
                }
            }
            catch (Exception ex_)
            {

                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());

                return false;
            }
        }

        public static bool ExcluirUsuario(string usuario_, string hosts_ = null)
        {
            if (ControllerRepositorio.Ini.LinearOS) return true;

            if (ControllerRepositorio.Ini.LinearCloud) return true;

            // The admin account from the ini is never dropped; the name is lowercased before the
            // comparison.
            if (usuario_.ToLower().Equals(ControllerRepositorio.Ini.UsuarioADM)) return true;

            try
            {
                string enderecos = hosts_;

                // Example: hosts_ "localhost,%" checks and drops two accounts, while a null hosts_
                // handles only 'user'@'%'.
                if (string.IsNullOrEmpty(hosts_))
                    enderecos = _localCriacaoUsuario;

                using (var conexao = InstanciaConexao(BancoConexao.mysql))
                {
                    // Host entries are used exactly as split, without trimming, so a space after a
                    // comma becomes part of the host name.
                    foreach (var iend in enderecos.Split(','))
                    {
                        // Hosts without the account are skipped, so dropping a missing user still
                        // returns true.
                        if (ExisteUsuario(usuario_, iend))
                        {
                            var resposta = ExecutaInstrucaoSQL(@"drop user '" + EscapaValor(usuario_) + "'@'" + EscapaValor(iend) + "'", conexao);

                            if (resposta.ExecutadocomExito)
                            {
                                if (!ControllerRepositorio.Ini.LinearCloud)
                                    ExecutaInstrucaoSQL(@"flush privileges", conexao);
                            }
                        }
                    }
                    return true;
                }
            }
            catch (Exception ex_)
            {
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
                return false;
            }
        }
        /// <summary>
        /// Full access goes to the InternoAdminLinear application user or to any name whose last
        /// character is "2"; for example "relatorio2" gives true. An empty name makes Substring
        /// throw ArgumentOutOfRangeException, and a null name throws NullReferenceException.
        /// </summary>
        private static bool ConcederAcessoTotal(string usuario_)
        {
            bool totalAcesso = false;

            if (usuario_.ToLower().Equals(ControllerKeys.RecuperaKeysApp(Enums.Aplicacao.InternoAdminLinear).Usuario) ||
                usuario_.ToLower().Substring(usuario_.Length - 1, 1).Equals("2"))
                totalAcesso = true;

            return totalAcesso;

        }

        /// <summary>
        /// Creates the account on each listed host where ExisteUsuario does not find it, then
        /// grants privilegios if any were given. Accounts that already exist on a host keep their
        /// password and privileges. Under LinearOS or LinearCloud it does nothing and reports true,
        /// and any exception is logged and gives false.
        /// </summary>
        public static bool CriarUsuario(string usuario_, string senha_, string privilegios = null, string hosts_ = null, string tabelaEspecifica_ = null, string bancoDados = null)
        {
            if (ControllerRepositorio.Ini.LinearOS) return true;

            if (ControllerRepositorio.Ini.LinearCloud) return true;

            try
            {
                var Enderecos = !string.IsNullOrEmpty(hosts_) ? hosts_ : _localCriacaoUsuario;

                using (var conexao = InstanciaConexao(BancoConexao.mysql))
                {
                    foreach (var iEnd in Enderecos.Split(','))
                    {
                        if (!ExisteUsuario(usuario_, iEnd))
                        {
                            StringBuilder query = new StringBuilder("create user '" + EscapaValor(usuario_) + "'@'" + EscapaValor(iEnd) + "' identified ");

                            // MySQL 8 accounts are created with mysql_native_password; older
                            // servers use the plain "identified by" form.
                            if (ControllerRepositorio.VersaoMysql == 8)
                                query.Append(" with mysql_native_password by ");
                            else
                            {
                                query.Append(" by ");
                                // A password starting with "*" and at least 40 characters long is
                                // sent as IDENTIFIED BY PASSWORD, which MySQL reads as an already
                                // hashed value. An empty password makes Substring throw, and the
                                // catch turns that into false.
                                if (senha_.Substring(0, 1) == "*" &&
                                  senha_.Length >= 40)
                                    query.Append(" password ");
                            }
                            query.Append("'" + EscapaValor(senha_) + "'");

                            var retorno = ExecutaInstrucaoSQL(query.ToString(), conexao);

                            if (retorno.ExecutadocomExito)
                            {
                                // ConcederPrivilegio opens its own connection, and its result does
                                // not change this method's result.
                                if (!String.IsNullOrEmpty(privilegios))
                                    ConcederPrivilegio(usuario_, iEnd, tipoPrivilegio_: privilegios, tabelaEspecifica_: tabelaEspecifica_, bancoDados: bancoDados);
                            }
                        }
                         
                    }

                    // One flush runs after all hosts are processed, even when nothing was created.
                    if (!ControllerRepositorio.Ini.LinearCloud)
                        ExecutaInstrucaoSQL(@"flush privileges", conexao);
                    return true;
                }
            }
            catch (Exception ex_)
            {
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Issues one "grant ... with grant option" per host and target pair, and only for hosts
        /// where the account exists. A missing privilege type means the MySQL 8 list or "all
        /// privileges". An empty target becomes *.*. A target given without bancoDados becomes
        /// "target.*", so it acts as a database name. With bancoDados it becomes
        /// "bancoDados.target". Example: tables "vendas,estoque", bancoDados "loja", hosts null
        /// gives two grants to 'user'@'%'.
        /// </summary>
        public static bool ConcederPrivilegio(string usuario_, string hosts_ = null, string tipoPrivilegio_ = null, string tabelaEspecifica_ = null, string bancoDados = null)
        {
            if (ControllerRepositorio.Ini.LinearOS) return true;

            if (ControllerRepositorio.Ini.LinearCloud) return true;

            var query = new System.Text.StringBuilder("grant ");

            // Runs before the try block, so an exception from ConcederAcessoTotal reaches the
            // caller. Full-access users lose any requested privileges and tables, so they always
            // get the default list on *.*.
            if (ConcederAcessoTotal(usuario_))
            {
                tipoPrivilegio_ = null;
                tabelaEspecifica_ = string.Empty;
            }

            try
            {
                if (string.IsNullOrEmpty(tabelaEspecifica_)) tabelaEspecifica_ = string.Empty;
                var enderecos = !string.IsNullOrEmpty(hosts_) ? hosts_ : _localCriacaoUsuario;

                if (string.IsNullOrEmpty(tipoPrivilegio_))
                {
                    if (ControllerRepositorio.VersaoMysql == 8)
                        tipoPrivilegio_ = _permissoesMysql8;
                    else
                        tipoPrivilegio_ = " all privileges ";
                }

                query.Append(tipoPrivilegio_);
                // Splitting an empty string yields one empty entry, so each host gets at least one
                // grant, on *.*.
                var tabelaEsp = tabelaEspecifica_.Split(',');

                using (var conexao = InstanciaConexao(BancoConexao.mysql))
                {
                    foreach (var iend in enderecos.Split(','))
                    {
                        foreach (var tbEspecifica in tabelaEsp)
                        {
                            string tabelasEncontradas = string.Empty;

                            if (string.IsNullOrEmpty(tbEspecifica))
                                tabelasEncontradas = " *.* ";
                            else
                            {
                                if (string.IsNullOrEmpty(bancoDados))
                                    tabelasEncontradas = (tbEspecifica + ".* ");
                                else
                                    tabelasEncontradas = bancoDados + "." + tbEspecifica;
                            }

                            // Each statement starts from a fresh copy of the "grant <privileges>"
                            // prefix so that targets do not pile up in one string.
                            var instrucao = new StringBuilder(query.ToString());

                            instrucao.Append(" on " + tabelasEncontradas + " to '" + EscapaValor(usuario_) + "'@'" + EscapaValor(iend) + "' ");

                            instrucao.Append(" with grant option ");

                            if (ExisteUsuario(usuario_, iend))
                                ExecutaInstrucaoSQL(instrucao.ToString(), conexao);
                        }
                    }

                    // One flush after all grants; if the connection failed, ExecutaInstrucaoSQL
                    // opens its own.
                    if (!ControllerRepositorio.Ini.LinearCloud)
                        ExecutaInstrucaoSQL(@"flush privileges", conexao);
                }
                return true;
            }
            catch (Exception ex_)
            {
                ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod());
                return false;
            }
        }
        #endregion usuario

        #region sql
        /// <summary>
        /// Runs a non-query and reports the outcome in an hExecucao instead of throwing. Any
        /// exception is stored, ExecutadocomExito is true only when none occurred, and
        /// RegistrosAfetados holds the affected row count. A null or closed conexao_ is replaced
        /// with a new admin connection to the mysql database.
        /// </summary>
        public static hExecucao ExecutaInstrucaoSQL(String query_, MySqlConnection conexao_ = null)
        {
            hExecucao retorno = new hExecucao();

            MySqlConnection _conexao = conexao_;
            if (_conexao == null || !(_conexao.State == ConnectionState.Open))
                _conexao = InstanciaConexao(BancoConexao.mysql);

            try
            {
                // If the replacement connection could not be opened, CreateCommand throws on null
                // here and the failure is captured like any other.
                using (MySqlCommand comando = _conexao.CreateCommand())
                {
                    comando.CommandType = CommandType.Text;
                    comando.CommandText = query_;
                    comando.Connection = _conexao;

                    retorno.RegistrosAfetados = comando.ExecuteNonQuery();
                }
            }
            catch (Exception ex_)
            {
                retorno.Exception = ex_;
            }
            finally
            {
                retorno.ExecutadocomExito = retorno.Exception == null;

                // Only a connection opened here because conexao_ was null is closed; a caller's
                // connection stays with the caller.
                if (conexao_ == null)
                    FecharConexao(_conexao);
            }
            return retorno;
        }

        public static void FecharConexao(MySqlConnection conexao_)
        {
            // Closes only when open, then disposes in every non-null case, so a broken or already
            // closed connection is still released.
            if (conexao_ == null) return;
            if (conexao_.State.Equals(ConnectionState.Open)) conexao_.Close();
            conexao_.Dispose();
        }

        private static string EscapaValor(string valor_)
        {
            // Escapes quotes and backslashes for use inside single-quoted SQL literals; null and
            // empty both become an empty literal.
            return string.IsNullOrEmpty(valor_) ? string.Empty : MySqlHelper.EscapeString(valor_);
        }

        /// <summary>
        /// Reads one server variable through SHOW VARIABLES LIKE, with the name lowercased, on the
        /// default database connection. It returns the value column of the first matching row, or
        /// the text "null" when no row matches or the value is DB NULL. Any exception, such as a
        /// null variavel_, is swallowed and yields an empty string.
        /// </summary>
        public static string RecuperaVariavelMySQL(string variavel_)
        {
            var resultado = string.Empty;

            try
            {
                var _query = "show variables like '" + EscapaValor(variavel_.ToLower()) + "'";

                using (var conexao = InstanciaConexao())
                {
                    using (MySqlDataReader drSHVariables = RecuperaReader(_query, conexao))
                    {
                        if (drSHVariables != null && drSHVariables.Read())
                            if (!drSHVariables.IsDBNull(drSHVariables.GetOrdinal("value")))
                                resultado = drSHVariables.GetString(drSHVariables.GetOrdinal("value"));
                    }
                }

                // The text "null" separates "variable not found" from the empty string left by the
                // catch path.
                if(string.IsNullOrEmpty(resultado)) resultado = "null";
            }
            catch
            {
            }

            return resultado;
        }

        /// <summary>
        /// Reads the server clock with "select now()". It returns 1/1/0001 when the query fails,
        /// including when the connection is null or closed.
        /// </summary>
        private static DateTime RecuperaDataHoraConexao(MySqlConnection conexao_)
        {
            var retorno = new DateTime(1, 1, 1);
            try
            {
                var query = "select now() ";

                using (MySqlCommand comando = new MySqlCommand(query, conexao_))
                {
                    retorno = (DateTime)comando.ExecuteScalar();
                }
            }
            catch
            {

            }

            return retorno;
        }
        #endregion sql

        #region pesquisa
        /// <summary>
        /// Makes sure each application's MySQL account exists with its current keys, at most once
        /// per local calendar day. The guard is a USERCONTROLLER row in ctb_tabelasexternas whose
        /// datahoraimportacao is compared with today's date. The method returns early under
        /// LinearOS or LinearCloud, or when the admin connection test fails. Without that table the
        /// whole pass runs on every call and no marker is written.
        /// </summary>
        public static void CriarUsuariosPadrao(int app_)
        {
            if (ControllerRepositorio.Ini.LinearOS) return;

            if (ControllerRepositorio.Ini.LinearCloud) return;

            if (!TestarConexaoporParametro(ControllerRepositorio.Ini.Servidor, ControllerRepositorio.Ini.NomeBanco, 
                ControllerRepositorio.Ini.PortaBanco, ControllerRepositorio.Ini.LinearCloud, ControllerRepositorio.Ini.LinearOS))
                return;

            // Stays null when the marker row is missing, which later selects the insert branch
            // instead of the update.
            var usuarioVelrivel = default(UserMysql);

            var possuiTabela = ExisteTabela_CampoTabela("ctb_tabelasexternas", BancoConexao.velrivel);

            using (var conexao = InstanciaConexao(BancoConexao.velrivel))
            {
                #region  usuario
                if (possuiTabela)
                {
                    var query = "select id,nomearquivo,nometabela,datahoraimportacao from ctb_tabelasexternas \r\n                where nomearquivo = 'USERCONTROLLER'";

                    using (var drUserVelrivel = ControllerHelper.RecuperaReader(query, conexao))
                    {
                        if (drUserVelrivel != null && drUserVelrivel.Read())
                        {
                            usuarioVelrivel = new UserMysql
                            {
                                Id = drUserVelrivel.GetInt32(drUserVelrivel.GetOrdinal("id")),
                                DataVerificacao = drUserVelrivel.GetDateTime(drUserVelrivel.GetOrdinal("datahoraimportacao"))
                            };
                        }
                    }

                    if (usuarioVelrivel != null)
                    {
                        // A marker already stamped today stops the whole pass before any account
                        // work.
                        if (usuarioVelrivel.DataVerificacao.Date == DateTime.Now.Date) return;
                    }
                }
                #endregion usuario

                var resultadoEnum = new List<Enums.Aplicacao>();


                // Every Aplicacao value except Null, InternoRoot, BeltaroOS and InternoAdminLinear
                // gets its account checked.
                foreach (Enums.Aplicacao _enum in Enum.GetValues(typeof(Enums.Aplicacao)))//percorre cada item do enum
                {
                    var enumAplicacao = _enum;
                    switch (enumAplicacao)
                    {
                        case Enums.Aplicacao.Null:
                        case Enums.Aplicacao.InternoRoot:
                        case Enums.Aplicacao.BeltaroOS:
                        case Enums.Aplicacao.InternoAdminLinear:
                            continue;
                    }
                    resultadoEnum.Add(_enum);
                }

                foreach (Enums.Aplicacao enumItem in resultadoEnum)
                {
                    mKeys keys = ControllerKeys.RecuperaKeysApp(enumItem);

                    // The host list is fixed to the single wildcard host here.
                    var enderecos = "%".Split(',');

                    foreach (string iend in enderecos)
                    {
                        // Missing accounts are created without privileges and then granted the
                        // default set. Existing ones have their password reset to the current keys
                        // on every pass.
                        if (!ExisteUsuario(keys.Usuario, iend))
                        {
                            //se não existe o usuario, cria
                            if (CriarUsuario(keys.Usuario, keys.Senha, hosts_: iend))
                                ConcederPrivilegio(keys.Usuario, iend);
                        }
                        else AlterarSenhaUsuario(keys.Usuario, keys.Senha, iend);
                    }
                }

                #region control
                if (possuiTabela)
                {
                    var query = new StringBuilder();
                    // The first pass inserts the marker row; later passes update that row's
                    // timestamp by id.
                    if (usuarioVelrivel == null)
                    {
                        query.Append("insert into ctb_tabelasexternas ");
                        query.Append("(id,nomearquivo,datahoralog,nometabela,versao,datahoraimportacao)");
                        query.Append(" values ");
                        query.Append("(null,'USERCONTROLLER',CURRENT_TIMESTAMP(),'','',CURRENT_TIMESTAMP())");
                    }
                    else
                        query.Append(string.Format("update ctb_tabelasexternas set datahoraimportacao = CURRENT_TIMESTAMP() where id = {0}", usuarioVelrivel.Id));

                    ExecutaInstrucaoSQL(query.ToString(), conexao);
                }
                #endregion
            }
        }

        /// <summary>
        /// Reports whether a stored procedure exists in the database chosen by bancoConexao_. A
        /// cached "procedure" entry answers at once. Otherwise information_schema.routines is
        /// counted through a mysql connection, and only a positive result is cached, so a missing
        /// procedure is queried again on every call. An empty name or a failed connection gives
        /// false.
        /// </summary>
        public static bool ExisteProcedure(string procedure_, BancoConexao bancoConexao_ = BancoConexao.velrivel)
        {
            if (string.IsNullOrEmpty(procedure_)) return false;

            var bancoDados = ControllerUtil.RecuperaNomeBancoCorrente(bancoConexao_);

            bool retorno = MShemaMySQL.ListShema.Where(p => p.Table_Schema.ToLower().Equals(bancoDados) && p.Table_Name.Equals(procedure_.ToLower()) && p.Tipo.Equals("procedure")).Any();

            if (retorno) return retorno;

            var query = new StringBuilder("select count(*) from information_schema.routines where specific_name = '" + EscapaValor(procedure_) + "' and routine_schema = '" + EscapaValor(bancoDados) + "'");

            retorno = false;

            using (var conexao = InstanciaConexao(BancoConexao.mysql))
            {
                if (conexao != null && conexao.State.Equals(ConnectionState.Open))
                {
                    using (MySqlCommand cmd = conexao.CreateCommand())
                    {
                        cmd.Connection = conexao;
                        cmd.CommandText = query.ToString();
                        cmd.CommandType = CommandType.Text;
                        // count(*) comes back as a 64-bit integer, which is why the cast targets
                        // Int64.
                        retorno = (Int64)cmd.ExecuteScalar() != 0;

                        if (retorno)
                        {
                            var tabela = new MShemaMySQL
                            {
                                Table_Name = procedure_.ToLower(),
                                Table_Schema = bancoDados,
                                Tipo = "procedure"

                            };

                            MShemaMySQL.ListShema.Add(tabela);
                        }
                    }
                }
            }

            return retorno;
        }

        /// <summary>
        /// Reports whether a table, or a given column of it, exists in the database chosen by
        /// bancoConexao_, checking the ListShema cache first. Example: ("control", repositorio,
        /// "myidkey") is a cache hit only when that exact column was cached before. Otherwise
        /// information_schema.columns is queried, and the first returned row is cached as a
        /// "tabela" entry.
        /// </summary>
        public static bool ExisteTabela_CampoTabela(string tabela_, BancoConexao bancoConexao_ = BancoConexao.velrivel, string campoTabela_ = null)
        {
            if (string.IsNullOrEmpty(tabela_)) return false;

            bool retorno = false;

            var databasenome = ControllerUtil.RecuperaNomeBancoCorrente(bancoConexao_);

            var tabelas = new List<MShemaMySQL>();

            foreach (MShemaMySQL iShema in MShemaMySQL.ListShema)
            {
                if (iShema.Table_Schema.ToLower().Equals(databasenome) && iShema.Table_Name.ToLower().Equals(tabela_) && iShema.Tipo.Equals("tabela"))
                    tabelas.Add(iShema);
            }

            // For a table-only check, any cached column of the table is enough. A column check
            // that misses in the cache falls through to the query.
            if (tabelas.Any())
            {
                if (!string.IsNullOrEmpty(campoTabela_))
                {
                    retorno = tabelas.Where(p => p.Column_Name.ToLower().Equals(campoTabela_)).Any();

                    if (retorno) return retorno;
                }
                else
                    retorno = true;
            }

            if (retorno) return retorno;

            // information_schema lists every database on the server, so the table_schema filter
            // picks the database whatever default database the connection has.
            var query = new StringBuilder("select table_name,table_schema,data_type,column_name from information_schema.columns");
            query.Append(" where table_schema = '" + EscapaValor(databasenome) + "'");
            query.Append(" and table_name = '" + EscapaValor(tabela_) + "'");

            // Without a column filter one row is enough to prove the table exists.
            if (!string.IsNullOrEmpty(campoTabela_))
                query.Append(" and column_name = '" + EscapaValor(campoTabela_) + "'");
            else
                query.Append(" limit 1");

            using (var conexao = InstanciaConexao(BancoConexao.velrivel))
            {
                using (MySqlDataReader dr = ControllerHelper.RecuperaReader(query.ToString(), conexao))
                {
                    if (dr != null && dr.Read())
                    {
						var tabela = new MShemaMySQL
						{
							Column_Name = dr.GetString(dr.GetOrdinal("column_name")),
							Data_Type = dr.GetString(dr.GetOrdinal("data_type")),
							Table_Name = dr.GetString(dr.GetOrdinal("table_name")),
							Table_Schema = dr.GetString(dr.GetOrdinal("table_schema")),
							Tipo = "tabela"

						};

						MShemaMySQL.ListShema.Add(tabela);

                        retorno = true;
                    }
                }
            }

            return retorno;
        }

        /// <summary>
        /// Makes sure the repository database has the control table: it is created when missing,
        /// and the myidkey column is added when an existing table lacks it. Both statements go
        /// through ExecutaInstrucaoSQL with no connection, so each runs on a connection that method
        /// opens and closes.
        /// </summary>
        public static void AjustaTabelaControl()
        {
            bool temTabela = ExisteTabela_CampoTabela("control", Enums.BancoConexao.repositorio);

            if (!temTabela)
            {
                var query = @"CREATE TABLE control (myDate VARCHAR(10) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',
	                            myControl VARCHAR(50) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',
	                            myTable VARCHAR(50) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',
	                            myNum INT(4) NOT NULL DEFAULT '0',
	                            backup VARCHAR(1) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',
	                            license VARCHAR(50) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	                            myidkey VARCHAR(50) NULL DEFAULT '' COLLATE 'latin1_swedish_ci',
	                            PRIMARY KEY(myTable) USING BTREE)
                                COLLATE = 'latin1_swedish_ci'
                                ENGINE = innodb";

                ExecutaInstrucaoSQL(query);
            }
            else
            {
                bool campoIdkey = ExisteTabela_CampoTabela("control", Enums.BancoConexao.repositorio, "myidkey");

                if (!campoIdkey)
                    ExecutaInstrucaoSQL(@"alter table control add column myidkey varchar(50) null default ''");
            }
        }

        /// <summary>
        /// Builds "select campo from tabela [where ...] [order by ...] limit 1" from raw SQL
        /// fragments and returns the first value as a string inside an object. Example:
        /// ("clientes", "nome", "codigo=5") reads one nome. When the value is null or DBNull, or
        /// any step throws, the fallback from TrataRetornoLerNome is returned.
        /// </summary>
        public static object LerNome(string tabela_, string campoRetorno_, string criterio_ = null, BancoConexao bancoConexao_ = BancoConexao.velrivel, TrataRetorno tipoRetorno = TrataRetorno.retString, string orderBy_ = null)
        {
            var retorno = string.Empty;

            try
            {
                StringBuilder query = new StringBuilder();
                query.Append("select " + campoRetorno_);
                query.Append(" from " + tabela_ + " ");

                if (!string.IsNullOrEmpty(criterio_)) query.Append(" where " + criterio_ + " ");

                if (!string.IsNullOrEmpty(orderBy_)) query.Append(" order by " + orderBy_ + " ");

                // " limit 1" is added only when ControllerFuncoes.ExisteTextoString does not find
                // that text in the query already.
                if (!ControllerFuncoes.ExisteTextoString(query.ToString(), "limit 1"))
                    query.Append(" limit 1 ");

                using (var conexao = InstanciaConexao(bancoConexao_))
                {
                    using (MySqlCommand comando = conexao.CreateCommand())
                    {
                        comando.Connection = conexao;
                        comando.CommandText = query.ToString();
                        comando.CommandType = CommandType.Text;

                        var resultado = comando.ExecuteScalar();
                        // Convert.ToString turns both null and DBNull into an empty string, which
                        // then selects the fallback.
                        retorno = Convert.ToString(resultado);

                        if(string.IsNullOrEmpty(retorno))
                            retorno = TrataRetornoLerNome(tipoRetorno);
                    }
                }

                return retorno;
            }
            catch
            {
                return TrataRetornoLerNome(tipoRetorno);
            }
        }

        /// <summary>
        /// Fallback for LerNome: "0" for retInteiro and an empty string for every other return
        /// type.
        /// </summary>
        private static string TrataRetornoLerNome(TrataRetorno tipoRetorno_)
        {
            var retorno = string.Empty;

            switch (tipoRetorno_)
            {
                case (TrataRetorno.retInteiro):
                    retorno = "0";
                    break;
            }

            return retorno;
        }

        /// <summary>
        /// Checks whether nomeBanco_ exists on a server, using the admin credentials chosen by
        /// RecuperaDadosADM. It first tests a connection to the mysql database and returns false if
        /// that fails. It then scans SHOW DATABASES and compares names case-insensitively, stopping
        /// at the first match.
        /// </summary>
        public static bool ExisteBancoDados(string servidor_, string nomeBanco_, string portaBanco_, bool linearCloud_, bool bBeltaroOs_ = false)
        {
            bool retorno = false;

            if (!TestarConexaoporParametro(servidor_, "mysql", portaBanco_, linearCloud_, bBeltaroOs_)) return retorno;

            var Parametros = ControllerRepositorio.RecuperaDadosADM(linearCloud_, bBeltaroOs_);

            var query = "show databases";
            // This path also runs ExecutaProcedures on the new connection.
            using (var conexao = InstanciaConexaoMySqlDataporParametro(servidor_, "mysql", portaBanco_, usuario_: Parametros.Usuario, senha_: Parametros.Senha))
            {
                using (MySqlDataReader dr = ControllerHelper.RecuperaReader(query, conexao))
                {
                    while (dr != null && dr.Read())
                    {
                        string result = dr.GetString(dr.GetOrdinal("database"));
                        if (result.ToLower().Equals(nomeBanco_.ToLower()))
                        {
                            retorno = true;
                            break;
                        }
                    }
                }
            }
            return retorno;
        }

        /// <summary>
        /// Creates logerro when the cache and information_schema do not show it. "if not exists"
        /// keeps the statement harmless if the table appears between the check and the create. The
        /// storage engine comes from the ini.
        /// </summary>
        private static void CriarTabelaLog(MySqlConnection conexao_)
        {
            if (ExisteTabela_CampoTabela("logerro", BancoConexao.velrivel)) return;

            var query = @"create table if not exists logerro (
	        codigo INT(6) NOT NULL AUTO_INCREMENT,
	        numero VARCHAR(30) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        descricao LONGTEXT NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        linha INT(6) NULL DEFAULT '0',
	        modulo VARCHAR(50) NULL DEFAULT '0' COLLATE 'latin1_swedish_ci',
	        rotina VARCHAR(50) NULL DEFAULT '0' COLLATE 'latin1_swedish_ci',
	        usuario INT(4) NULL DEFAULT NULL,
	        data DATE NULL DEFAULT NULL,
	        hora TIME NULL DEFAULT NULL,
	        nomecomputador VARCHAR(20) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        versao VARCHAR(60) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        obs VARCHAR(255) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        stacktrace LONGTEXT NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
	        PRIMARY KEY(codigo) USING BTREE,
            INDEX codigo (codigo) USING BTREE)
            COLLATE = 'latin1_swedish_ci'
            ENGINE = " + ControllerRepositorio.Ini.Engine;

            ExecutaInstrucaoSQL(query, conexao_);
        }

        /// <summary>
        /// Writes one logerro row unless the same error was already logged today by this process.
        /// Values are cut by AjustaCampo to 30, 20000, 50, 50, 50 and 250 characters. The user
        /// column is always 9999, and the date and time come from the server. A null text argument
        /// throws in the repeat check, before the try; later failures are swallowed.
        /// </summary>
        public static void SalvarLogErro(string numeroErro_, string descricao_, string modulo_, string rotina_, int linha_, string versao_, string observacao_, string stackTrace_)
        {
            if (_dataAuxiliarLogErro.Date != DateTime.Now.Date) _listaLogErro = null;

            if (_listaLogErro == null) _listaLogErro = new List<MLogErro>();

            if (_listaLogErro.Where(p => p.NumeroErro.ToUpper() == numeroErro_.ToUpper() && p.Descricao.ToUpper() == descricao_.ToUpper() && p.Modulo.ToUpper() == modulo_.ToUpper() && p.Rotina.ToUpper() == rotina_.ToUpper()).Any()) return;

            using (var conexao = ControllerHelper.InstanciaConexao(BancoConexao.velrivel))
            {
                // Without a connection nothing is written and the error is not remembered, so the
                // next report tries again.
                if (conexao == null) return;

                ControllerHelper.CriarTabelaLog(conexao);

                try
                {
                    numeroErro_ = ControllerUtil.AjustaCampo(numeroErro_, 30);
                    descricao_ = ControllerUtil.AjustaCampo(descricao_, 20000);
                    modulo_ = ControllerUtil.AjustaCampo(modulo_, 50);
                    rotina_ = ControllerUtil.AjustaCampo(rotina_, 50);
                    versao_ = ControllerUtil.AjustaCampo(versao_, 50);
                    observacao_ = ControllerUtil.AjustaCampo(observacao_, 250);

                    var nomecomputador = ControllerUtil.AjustaCampo(Environment.MachineName, 20);

                    var insert = new StringBuilder("insert into logerro ");
                    insert.Append("(numero,descricao,linha,modulo,rotina,usuario,data,hora,nomecomputador,versao,obs,stacktrace)");
                    insert.Append(" values ");
                    insert.Append(string.Format("('{0}','{1}',{2},'{3}','{4}',{5}", EscapaValor(numeroErro_), EscapaValor(descricao_), linha_, EscapaValor(modulo_), EscapaValor(rotina_), 9999));
                    insert.Append(",curdate(),curtime(),'" + EscapaValor(nomecomputador) + "','" + EscapaValor(versao_) + "','" + EscapaValor(observacao_) + "','" + EscapaValor(stackTrace_) + "')");

                    if (ControllerHelper.ExecutaInstrucaoSQL(insert.ToString(), conexao).ExecutadocomExito)
                    {
                        var mLogErro = new MLogErro { NumeroErro = numeroErro_, Descricao = descricao_, Modulo = modulo_, Rotina = rotina_ };
                        _listaLogErro.Add(mLogErro);
                    }

                    // The stamp is refreshed on every attempt, so the list is reset by the first
                    // call on a new day.
                    _dataAuxiliarLogErro = DateTime.Now;
                }
                catch
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Counts the rows of tabela_ in the default database, with an optional raw where clause.
        /// Example: ("pedidos", "status='A'") runs "select coalesce(count(*), 0) from pedidos where
        /// status='A'". It returns 0 when the table is not found and -1 when the query fails. A
        /// connection opened here is closed in finally.
        /// </summary>
        public static long RecuperaQuantidadeRegistroTabela(string tabela_, string criterio_ = null, MySqlConnection conexao_ = null)
        {
            long quantidade = 0;

            if (!ExisteTabela_CampoTabela(tabela_)) return quantidade;

            MySqlConnection _conexao = conexao_;
            if (_conexao == null || !(_conexao.State == ConnectionState.Open))
                _conexao = InstanciaConexao();

            StringBuilder query = new StringBuilder("select coalesce(count(*), 0) from " + tabela_ + " ");
            if (!string.IsNullOrEmpty(criterio_)) query.Append("where " + criterio_ + " ");

            try
            {
                using (var comando = new MySqlCommand(query.ToString(), _conexao))
                {
                    quantidade = Convert.ToInt64(comando.ExecuteScalar(), System.Globalization.CultureInfo.CurrentCulture);
                }
            }
            catch
            {
                quantidade = -1;
            }
            finally
            {
                // Checked after the query: a caller's connection that is still open is kept, and
                // any other connection is closed.
                if (conexao_ == null || !(conexao_.State == ConnectionState.Open))
                    FecharConexao(_conexao);
            }
            return quantidade;
        }
        #endregion

        #region conexao
        private static MySqlConnectionStringBuilder ConnectionStringMysqlData(mConexao modelo_)
        {
            var ConnectionStringMysql = new MySqlConnectionStringBuilder();
            ConnectionStringMysql.Server = modelo_.Servidor.Replace("localhost", "127.0.0.1");
            ConnectionStringMysql.Port = Convert.ToUInt32(modelo_.PortaBanco);
            ConnectionStringMysql.UserID = modelo_.Usuario;
            ConnectionStringMysql.Password = modelo_.Senha;
            ConnectionStringMysql.Database = modelo_.NomeBanco;

            if (modelo_.TesteConexao)
                ConnectionStringMysql.ConnectionTimeout = 30;
            else
                ConnectionStringMysql.ConnectionTimeout = 99999;

            ConnectionStringMysql.AllowUserVariables = true;
            ConnectionStringMysql.SslMode = MySqlSslMode.Preferred;
            ConnectionStringMysql.Pooling = true;
            ConnectionStringMysql.MinimumPoolSize = 0;
            ConnectionStringMysql.MaximumPoolSize = 200;
            ConnectionStringMysql.ConnectionLifeTime = 300;
            ConnectionStringMysql.AllowPublicKeyRetrieval = true;
            return ConnectionStringMysql;
        }

        /// <summary>
        /// Opens without retry or logging for connection tests; any failure returns null.
        /// </summary>
        private static MySqlConnection ConectaMysqlDataTesteConexao(mConexao modelo_)
        {
            MySqlConnection conexao;
            try
            {
                conexao = new MySqlConnection(ConnectionStringMysqlData(modelo_).ToString());
                conexao.Open();
            }
            catch
            {

                conexao = null;
            }
            return conexao;
        }
        /// <summary>
        /// Opens a pooled connection. Every 400 calls, counted in _pooling, all pools are cleared
        /// first. A first exception whose message contains "The timeout period" sets the counter to
        /// 401 and retries, so the retry starts with a pool clear. A second timeout or any other
        /// failure is logged with server, database, port and counter, and null is returned.
        /// Example: at 399 a call opens and leaves 400, and the next call clears, opens and leaves
        /// 1.
        /// </summary>
        private static MySqlConnection ConectaMysqlData(mConexao modelo_)
        {
            MySqlConnection conexao = null;
            bool repetiu = false;

            while (true)
            {
                try

                {
                    if (_pooling >= 400)
                    {
                        MySqlConnection.ClearAllPools();
                        _pooling = 0;
                    }

                    conexao = new MySqlConnection(ConnectionStringMysqlData(modelo_).ToString());
                    conexao.Open();

                    // Covers an Open that returns without throwing but leaves the connection not
                    // open.
                    if (conexao.State != ConnectionState.Open) conexao = null;                                      
                }
                catch (Exception ex_)
                {
                    if (!repetiu && ControllerFuncoes.ExisteTextoString(ex_.Message, "The timeout period"))
                    {
                        repetiu = true;
                        _pooling = 401;
                        // continue goes back for the single retry; the break below ends the loop
                        // after a success or a logged failure.
                        continue;
                    }

                    if (conexao != null) conexao.Dispose();
                    conexao = null;

                    string observacao = "Servidor: " + modelo_.Servidor + "|Banco: " + modelo_.NomeBanco + "|Porta: " + modelo_.PortaBanco + "|Pooling: " + _pooling.ToString();

                    ControllerLog.Excecao(ex_, MethodBase.GetCurrentMethod(), observacao);
                }
                break;
            }

            // Counts every call, whether it succeeded or failed.
            _pooling++;

            return conexao;
        }

        /// <summary>
        /// Connects to an explicit server, database and port. When both usuario_ and senha_ are
        /// empty, the credentials come from ControllerKeys for aplicacao_, cast to Aplicacao, with
        /// -99 as the default. The new connection, even a null one, then goes through
        /// ExecutaProcedures.
        /// </summary>
        public static MySqlConnection InstanciaConexaoMySqlDataporParametro(string servidor_, string nomeBanco_, string portaBanco_, int aplicacao_ = -99, string usuario_ = null, string senha_ = null)
        {
            if (string.IsNullOrEmpty(usuario_) && string.IsNullOrEmpty(senha_))
            {
                var keys = ControllerKeys.RecuperaKeysApp((Enums.Aplicacao)aplicacao_);
                usuario_ = keys.Usuario;
                senha_ = keys.Senha;
            }

            mConexao mConexao = new mConexao
            {
                Servidor = servidor_,
                PortaBanco = portaBanco_,
                NomeBanco = nomeBanco_,
                Usuario = usuario_,
                Senha = senha_

            };

            var novaConexao = ConectaMysqlData(mConexao);

            ExecutaProcedures(novaConexao);

            return novaConexao;
        }

        /// <summary>
        /// Connects with the ini server and port, the database that bancoConexao_ maps to (1 by
        /// default), and the keys of aplicacao_. ExecutaProcedures then runs as in the parameter
        /// version.
        /// </summary>
        public static MySqlConnection InstanciaConexaoMySqlDataIni(int bancoConexao_ = 1, int aplicacao_ = -99)
        {
            var _dataBaseName = ControllerUtil.RecuperaNomeBancoCorrente((BancoConexao)bancoConexao_);

            var keys = ControllerKeys.RecuperaKeysApp((Enums.Aplicacao)aplicacao_);

            mConexao mConexao = new mConexao
            {
                Servidor = ControllerRepositorio.Ini.Servidor,
                PortaBanco = ControllerRepositorio.Ini.PortaBanco,
                NomeBanco = _dataBaseName,
                Usuario = keys.Usuario,
                Senha = keys.Senha
            };

            var novaconexao = ConectaMysqlData(mConexao);

            ExecutaProcedures(novaconexao);

            return novaconexao;
        }


        /// <summary>
        /// Installs killProcessMonitor in the default database when ExisteProcedure does not find
        /// it. The procedure walks information_schema.processlist for one fixed account's
        /// connections that have been in Sleep for 600 seconds or more, and it kills each one
        /// except the connection running it. Errors are swallowed.
        /// </summary>
        public static void ProcedureKillConexaoMonitor()
        {
            if (ExisteProcedure("killProcessMonitor")) return;

            var procedure = @"DELIMITER $$
            CREATE PROCEDURE killProcessMonitor()
            BEGIN
            DECLARE finished INT DEFAULT 0;
            DECLARE proc_id INT;
            DECLARE proc_id_cursor CURSOR FOR SELECT id FROM information_schema.processlist where user = 'linearmonitor_2' and command = 'Sleep' and time >= 600;
            DECLARE CONTINUE HANDLER FOR NOT FOUND SET finished = 1;

            OPEN proc_id_cursor;
            proc_id_cursor_loop: LOOP
            FETCH proc_id_cursor INTO proc_id;

            IF finished = 1 THEN
              LEAVE proc_id_cursor_loop;
            END IF;

            IF proc_id<> CONNECTION_ID() THEN
        
              KILL proc_id;
            END IF;

            END LOOP proc_id_cursor_loop;
            CLOSE proc_id_cursor;
            END$$
            DELIMITER;";
            try
            {
                using (var conexao = InstanciaConexao())
                {
                    // The old definition is dropped first, and the create runs only if that drop
                    // statement succeeded.
                    if (ControllerHelper.ExecutaInstrucaoSQL("drop procedure if exists killProcessMonitor", conexao).ExecutadocomExito)
                    {
                        // The "$$" delimiter keeps the semicolons inside the procedure body from
                        // splitting it into separate statements.
                        MySqlScript script = new MySqlScript
                        {
                            Delimiter = "$$",
                            Connection = conexao,
                            Query = procedure
                        };

                        script.Execute();
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Calls a parameterless stored procedure by name on a new default-database connection, but
        /// only when ExisteProcedure finds it. Every error is swallowed.
        /// </summary>
        private static void ExecutaProcedure(string procedure_)
        {
            try
            {
                if (!ExisteProcedure(procedure_)) return;

                using (var conexao = InstanciaConexao())
                {
                    if (conexao != null)
                    {
                        using (MySqlCommand command = new MySqlCommand(procedure_, conexao))
                        {
                            command.Connection = conexao;
                            command.CommandText = procedure_;
                            command.CommandType = System.Data.CommandType.StoredProcedure;
                            command.ExecuteScalar();
                        }
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Runs killProcessMonitor at most once per ten minutes of server time, read with select
        /// now() on conexao_. Example: last run at 10:00, so 10:07 is skipped and 10:11 runs and
        /// stores 10:11. The first call always runs. If now() fails, its year-1 result gives a
        /// negative difference, so the call is skipped unless it has never run.
        /// </summary>
        public static void ExecutaProcedures(MySqlConnection conexao_)
        {
            var hrAtual = RecuperaDataHoraConexao(conexao_);

            if (dataHoraUltimaConexao.Year.Equals(1))
            {
                //nada
            }
            else
            if (hrAtual.Subtract(dataHoraUltimaConexao).TotalMinutes <= 10)
                return;

            // The procedure runs on its own connection from ExecutaProcedure, not on conexao_.
            ExecutaProcedure("killProcessMonitor");

            dataHoraUltimaConexao = hrAtual;
        }

        #endregion
    }
}
