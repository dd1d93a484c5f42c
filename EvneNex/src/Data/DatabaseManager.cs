using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using System.Runtime.CompilerServices;
using System.Reflection;
using MySql.Data.MySqlClient;
using EvneNex.DB;
using System.Globalization;
using RenveLio;
using System.Threading.Tasks;
using EvneNex.Model;

namespace EvneNex.Data
{
    /// <summary>
    /// Classe responsável por todo o controle de acesso aos bancos do MySQL, realizar específicas do sistema e log
    /// se houver falha.
    /// </summary>
    public class DatabaseManager: IDatabaseManager
    {
        /// <summary>
        /// Last value read per parameter key by LerParametro. Each instance has its own dictionary,
        /// and it is used as the fallback when a later read fails.
        /// </summary>
        private Dictionary<string, string> _parametrosMemoria = new Dictionary<string, string>();
        private int _pooling;

        /// <summary>
        /// CNPJ do monitor
        /// </summary>
        private string _cnpjMonitor { get; set; }

        /// <summary>
        /// Identificador que informa se a máquina é concentradora ou não.
        /// </summary>
        public bool maquinaConcentrado { get; set; }
        
        /// <summary>
        /// Construtor da classe onde carrega algumas variáveis que serão necessárias ao decorrer do processamento.
        /// </summary>
        public DatabaseManager()
        {
            //Carregamento das configurações em cada instância para evitar erro caso alguma chamada seja acionada antes do start do app
            CarregaConfiguracoes();
        }


        /// <summary>
        /// Recupera a quantidade de registros do select que ha no reader.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public long RecordCountReader(IDataReader reader)
        {
            // Counting enumerates the reader with Read(), so afterwards it sits past the last row.
            // Its rows cannot be read again.
            return ((MySqlDataReader)reader).Cast<object>().Count();
        }

        /// <summary>
        /// Método responsável por recuperar o número de registros que possuem no select do parâmetro.
        /// </summary>
        /// <param name="tabela_">Nome da tabela</param>
        /// <param name="conexao_">Conexão de banco de dados</param>
        /// <param name="criterio_">Criterios</param>
        /// <returns>long</returns>
        public long RecuperaQuantidadeRegistroTabela(string tabela_, IDbConnection conexao_, string criterio_ = null)
        {
            long retorno = 0;
            // A missing table returns 0 without running the count.
            if (!this.TabelaExistente(tabela_, conexao_))
            {
                return 0;
            }

            // criterio_ is appended verbatim after WHERE, so it must already be a complete
            // condition with its values quoted.
            StringBuilder query = new StringBuilder("select coalesce(count(*), 0) from " + tabela_ + " ");
            if (!string.IsNullOrEmpty(criterio_))
            {
                query.Append("where " + criterio_ + " ");
            }

            try
            {
                using (IDbCommand command = conexao_.CreateCommand())
                {
                    command.CommandType = CommandType.Text;
                    command.CommandText = query.ToString();
                    command.Connection = conexao_;
                    retorno = Convert.ToInt64(command.ExecuteScalar(), CultureInfo.CurrentCulture);
                }
            }
            catch (Exception ex_)
            {
                retorno = -1;
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
            return retorno;
        }

        /// <summary>
        /// Caso o valor desejado esteja contido dentro de outra string retorna valor booleano dizendo que sim ela existe.
        /// </summary>
        /// <param name="texto_">String - Texto onde será buscado o valor.</param>
        /// <param name="valor_">String - Valor desejado.</param>
        /// <returns>Se contem true</returns>
        public bool ExisteTextoString(string texto_, string valor_)
        {
            // texto_ must not be null. An empty or whitespace valor_ trims to "" and always
            // matches.
            return texto_.IndexOf(valor_.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0;
        }
        
        
        /// <summary>
        /// Retorna conexão do banco de dados MySqlConnection com passagem de parâmetros de banco.
        /// </summary>
        /// <param name="banco"></param>
        public IDbConnection InstanciaConexaoBanco(DBInfo banco)
        {
            return Repositorio.LinearSeguranca.InstanciaConexaoMySqlDataporParametro(banco.Server, banco.Nome, banco.Porta, -99, banco.Username, banco.Password);
        }

        /// <summary>
        /// Método responsável por fechar e dar o Dispose na conexão recebida por parâmetro
        /// </summary>
        /// <param name="conexao_"></param>
        public void FecharConexao(ref IDbConnection conexao_)
        {
            //Se existir conexão aberto solicitar o fechamento e o Dispose..
            if (conexao_ == null) { return; }
            // Close is skipped on an already closed connection, and Dispose always runs. The
            // caller's variable still refers to the disposed object afterwards.
            if (conexao_.State != ConnectionState.Closed)
            {
                //Solicita fechar a conecação com o Repositório..
                conexao_.Close();
            }

            //Posso fechar e deixar o objeto de conexão liberado para ser destruído..
            conexao_.Dispose();
        }

        /// <summary>
        /// Realiza o teste de conexão com o servidor e ié tanbém para o local MySQL.
        /// </summary>
        /// <returns></returns>
        public bool TestarConexaoBancoDados()
        {
            return Repositorio.LinearSeguranca.Helper.TestarConexaoporParametro(Repositorio.Ini.Servidor, Repositorio.Ini.NomeBanco, Repositorio.Ini.PortaBanco, Repositorio.Ini.LinearCloud, false);
        }

        /// <summary>
        /// Funcão responsável por retornar uma nova conexão ao Banco de dados Velrivel ou Repositório..
        /// </summary>
        /// <returns></returns>
        public IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel)
        {
            IDbConnection conexao           = null;
            try
            {
                // The first call loads settings, and later calls return on the flag check. The
                // connection string below reads values from Repositorio.Ini, so the load must come
                // first.
                CarregaConfiguracoes();
                MySqlConnectionStringBuilder connectionString = this.ConstruirConnectionString(bancoConexao_);
                
                //Define a conexão passando a string e o usuário para poder efetuar acesso ao Banco de dados Repositorio e Velrivel..
                conexao = new MySqlConnection(connectionString.ToString());
                // Open is inside the try so that a failed open disposes the new connection before
                // rethrowing. On success the caller owns the open connection and must dispose it.
                conexao.Open();
            }
            catch (Exception ex)
            {
                if (conexao != null)
                {
                    try
                    {
                        conexao.Dispose();
                    }
                    catch { }
                }

                Util.CriarLog("Erro ao criar conexão 2: " + ex.Message + " StackTrace: " + ex.StackTrace, "DBHelper", "ConexaoBD");
                //Não conectou e irá sair.
                throw;
            }
            return conexao;
        }

        /// <summary>
        /// Método que cria a string de conexão dependendo se é Linear Cloud ou não e do tipo de conexão desejada
        /// </summary>
        /// <param name="bancoConexao_">Tipo de conexão desejada</param>
        /// <returns>string de conexão</returns>
        private MySqlConnectionStringBuilder ConstruirConnectionString(BancoConexao bancoConexao_)
        {
            MySqlConnectionStringBuilder retorno = new MySqlConnectionStringBuilder();

            if (Repositorio.Ini.LinearCloud)
            {
                // In the cloud setup the enum's zero value is replaced by repositorio. Any other
                // value is kept as given.
                bancoConexao_ = bancoConexao_ == 0 ? BancoConexao.repositorio : bancoConexao_;
                retorno.UserID = "<CLOUD_DB_USER>";
                retorno.Password = "<CLOUD_DB_PASSWORD>";
            }
            else
            {
                // In the local setup repositorio is redirected to the mysql database. Every other
                // value is kept.
                bancoConexao_ = bancoConexao_ == BancoConexao.repositorio ? BancoConexao.mysql : bancoConexao_;
                retorno.UserID = Repositorio.LinearSeguranca.Ini.UsuarioADM;
                retorno.Password = Repositorio.LinearSeguranca.Ini.SenhaADM;
            }


            retorno.Server = Repositorio.Ini.Servidor;
            retorno.Port = Convert.ToUInt32(Repositorio.Ini.PortaBanco);

            // Only velrivel takes its database name from the ini. Every other member's enum name is
            // used verbatim as the database name, so those member names must match real schema
            // names.
            if (bancoConexao_ == BancoConexao.velrivel)
            {
                retorno.Database = Repositorio.Ini.NomeBanco;
            }
            else
            {
                retorno.Database = bancoConexao_.ToString();
            }

            // This lets SQL text use @user variables. Without it, MySql.Data treats every @name as
            // a command parameter and fails when one is not supplied.
            retorno.AllowUserVariables = true;
            retorno.SslMode = MySqlSslMode.Preferred;
            retorno.AllowPublicKeyRetrieval = true;
            retorno.MinimumPoolSize = 0;
            retorno.MaximumPoolSize = 500;
            // Pooled connections older than 280 seconds are discarded when returned to the pool
            // rather than reused. Each distinct connection string (cloud or local, and each
            // database) has its own pool.
            retorno.ConnectionLifeTime = 280;

            return retorno;
        }

        /// <summary>
        /// Método para tratar caracteres especiais para persitência de banco, evitando problemas de persistência das informações,
        /// recebe um texto e retorna o mesmo tratado com os caracteres corretos no lugar dos especiais do banco de dados, para
        /// efetuar a persistência sem problemas.
        /// </summary>
        /// <param name="texto">Texto enviado que será tratado.</param>
        /// <returns>Texto tratado.</returns>
        public string TrataCaracteresEspeciaisBD(string texto)
        {
            if (!string.IsNullOrEmpty(texto))
            {
                // Only single quotes are doubled for SQL literals. Null and empty text are
                // returned unchanged.
                texto = texto.Replace("'","''");
            }

            return texto;
        }

        /// <summary>
        /// Retorna cnpj do monitor
        /// </summary>
        /// <returns></returns>
        public string RecuperaCnpj()
        {
            // The value is cached per instance. A blank cached value counts as not cached, so an
            // empresa table with no rows, or a blank emp_cgc, is queried again on every call.
            if (!string.IsNullOrWhiteSpace(_cnpjMonitor))
            {
                return _cnpjMonitor;
            }

            try
            {
                // The company with the lowest emp_codigo supplies the CNPJ.
                string query       = "select emp_cgc from empresa order by emp_codigo limit 1";

                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDataReader dr = this.RecuperaReader(query, conexao))
                    {
                        if (dr.Read())
                        {
                            _cnpjMonitor = dr.GetString(dr.GetOrdinal("emp_cgc"));
                        }
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
            return _cnpjMonitor;
        }

        /// <summary>
        /// Método responsável por validar se determinado script poderá ou não for executado.
        /// </summary>
        /// <param name="comando"></param>
        /// <returns></returns>
        public bool ExecucaoPermitida(string comando)
        {
            bool retorno = true;
            int posIni = 0;
            // Everything below searches the lowercased text, so the table, index, column and
            // procedure names extracted from it are lowercase too.
            comando = comando.ToLower();

            // Order matters here. Index and trigger keywords are tested before the generic
            // "add"/"drop" branches, because "alter table t add index i" also contains "add" and
            // would otherwise be treated as a column. A command that matches no branch keeps the
            // initial true and is allowed to run.
            if (comando.IndexOf("add index") > 0 || comando.IndexOf("create index") > -1 || comando.IndexOf("create unique index") > -1 || comando.IndexOf("add unique index") > -1)
            {
                retorno = !this.IndexExistente(comando);
            }
            else if (comando.IndexOf("drop index") > -1)
            {
                retorno = this.IndexExistente(comando);
            }
            else if (comando.IndexOf("create table") >= 0)
            {
                retorno = !this.TabelaExistenteComando(comando);
            }
            else if (comando.IndexOf("drop table") >= 0)
            {
                retorno = this.TabelaExistenteComando(comando);
            }
            else if (comando.IndexOf("create procedure") > -1)
            {
                retorno = !this.ProcedureExistente(comando);
            }
            else if (comando.IndexOf("create trigger") > -1)
            {
                // This single-argument call binds to the private TriggerExistente(string comando),
                // which parses the name out of the command. C# prefers the overload that needs no
                // default argument over TriggerExistente(string, IDbConnection = null).
                retorno = !this.TriggerExistente(comando);
            }
            else if (comando.IndexOf("drop trigger") > -1)
            {
                retorno = this.TriggerExistente(comando);
            }
            else if (comando.IndexOf("add") > 0)
            {
                posIni = comando.IndexOf("add column");
                if (posIni > -1)
                {
                    // 11 is the length of "add column ", so posIni lands on the first character of
                    // the column name. Example: "alter table produto add column preco
                    // decimal(10,2)" yields "preco".
                    posIni += 11;
                }
                else
                {
                    // Without the COLUMN keyword, skip "add " (4 characters). Example: "alter
                    // table produto add preco int" yields "preco".
                    posIni = (comando.IndexOf("add") + 4);
                }
                retorno = !this.CampoExistente(comando, posIni);
            }
            else if (comando.IndexOf("drop") > 0)
            {
                posIni = comando.IndexOf("drop column");
                if (posIni > -1)
                {
                    // 12 is the length of "drop column ". Example: "alter table produto drop
                    // column preco" yields "preco".
                    posIni += 12;
                }
                else
                {
                    // Without the COLUMN keyword, skip "drop " (5 characters).
                    posIni = (comando.IndexOf("drop") + 5);
                }
                retorno = this.CampoExistente(comando, posIni);
            }

            return retorno;
        }

        /// <summary>
        /// Método para validar se tabela existente pelo comando do alter table.
        /// </summary>
        /// <param name="comando_">String - Comando do Alter.</param>
        /// <returns></returns>
        public bool TabelaExistenteComando(string comando)
        {
            try
            {
                // Offset 6 skips "table " to the table name, and backticks are removed. Example:
                // "create table `tabx` (" gives "tabx".
                int posIni      = comando.IndexOf("table", StringComparison.Ordinal);
                string tabela   = this.RecuperaPalavra((posIni + 6), comando).Replace("`", "");
                if (tabela == "if")
                {
                    tabela = this.RecuperaPalavra((comando.IndexOf("exists", posIni, StringComparison.Ordinal) + 7), comando).Replace("`", "");
                }

                return TabelaExistente(tabela);
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Efetua a verificação se o index existe na tabela específica.
        /// </summary>
        /// <param name="comando"></param>
        /// <returns></returns>
        private bool IndexExistente(string comando)
        {
            try
            {
                string tabela;
                // ALTER TABLE forms take the table after "table ". "create index i on t(...)" has
                // no "table", so the name is read after " on ".
                if (comando.IndexOf("table", StringComparison.Ordinal) > -1)
                {
                    tabela      = this.RecuperaPalavra((comando.IndexOf("table", StringComparison.Ordinal) + 6), comando);
                }
                else
                {
                    tabela      = this.RecuperaPalavra((comando.IndexOf(" on ", StringComparison.Ordinal) + 4), comando);
                }
                // Offset 6 skips "index ". Example: "create unique index idx_a on t(a)" gives
                // "idx_a".
                string index        = this.RecuperaPalavra((comando.IndexOf("index", StringComparison.Ordinal) + 6), comando);
                
                string query        = @"SELECT 1 FROM information_schema.STATISTICS WHERE table_schema = @schema" + 
                                    " AND TABLE_NAME = @tabela AND index_name = @index LIMIT 1";
                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Connection = conexao;
                        command.CommandTimeout = 999;
                        AdicionaParametro(command, "@schema", Repositorio.Ini.NomeBanco);
                        AdicionaParametro(command, "@tabela", tabela);
                        AdicionaParametro(command, "@index", index);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            // Any returned row means the index exists. The schema is always the
                            // configured main database.
                            return dr.Read();
                        }
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Método responsável por retornar qual tipo do enum conexão que é a conexão recebida por parâmetro.
        /// </summary>
        /// <param name="conexao_"></param>
        /// <returns></returns>
        public BancoConexao RecuperaEnumConexao(IDbConnection conexao_)
        {
            BancoConexao retorno = BancoConexao.velrivel;
            // A null or unopened connection, or any other database name, reports velrivel.
            if (conexao_ != null && conexao_.State == ConnectionState.Open)
            {
                switch (conexao_.Database.ToLower())
                {
                    case "mysql":
                        retorno = BancoConexao.mysql;
                        break;
                    case "repositorio":
                        retorno = BancoConexao.repositorio;
                        break;
                }
            }

            return retorno;
        }

        /// <summary>
        /// Lê parâmetro e retorna valor escolhido.
        /// </summary>
        /// <param name="sNomeTabela"></param>
        /// <param name="sCriterio"></param>
        /// <param name="sCampoRetorno"></param>
        /// <param name="sTipo"></param>
        /// <param name="sApelido"></param>
        /// <param name="sOrdem"></param>
        /// <param name="conexao_"></param>
        /// <returns></returns>
        public string LerNome(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", 
                              string sApelido = "", string sOrdem = "", IDbConnection conexao_ = null)
        {
            string retorno = string.Empty;
            IDbConnection conexaoInterna = conexao_;
            if (conexaoInterna == null || conexaoInterna.State != ConnectionState.Open)
            {
                conexaoInterna = this.ConexaoBD();
            }

            try
            {
                StringBuilder query = new StringBuilder();
                query.Append("select " + sCampoRetorno);
                if (!string.IsNullOrEmpty(sApelido) && !sCampoRetorno.ToLower().Contains(" as "))
                {
                    query.Append(" as " + sApelido + " ");
                }
                query.Append(" from " + sNomeTabela + " ");

                if (!string.IsNullOrEmpty(sCriterio))
                {
                    query.Append(" where " + sCriterio + " ");
                }

                if (!string.IsNullOrEmpty(sOrdem))
                {
                    query.Append(" order by " + sOrdem + " ");
                }

                //Se na instrução SQL, não existir a cláusula Limit, acrescentar o limite de 1 registro, para recuperar rápido o campo...
                if (!this.ExisteTextoString(query.ToString(), "limit ")) {
                    // ExisteTextoString trims its search value. Any "limit" text already in the
                    // statement, in any case and even inside a name or criterion, stops the extra
                    // "limit 1" from being appended.
                    query.Append(" limit 1 ");
                }

                //Ler o registro do Banco de dados..
                using (IDbCommand command = conexaoInterna.CreateCommand())
                {
                    command.Connection = conexaoInterna;
                    command.CommandText = query.ToString();
                    command.CommandType = CommandType.Text;
                    // Convert.ToString turns both a missing row (null) and a NULL column (DBNull)
                    // into "". All three cases, including a stored empty string, fall back to the
                    // default for sTipo.
                    retorno = Convert.ToString(command.ExecuteScalar());
                    if (string.IsNullOrEmpty(retorno))
                    {
                        retorno = this.TrataRetornoLernome(sTipo);
                    }
                }

                return retorno;
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                // Errors are logged and swallowed. The caller cannot tell a failure apart from a
                // missing row.
                return this.TrataRetornoLernome(sTipo);
            }
            finally
            {
                // The internal connection is closed only when the caller passed none. A connection
                // supplied by the caller is left as it was.
                if (conexao_ == null)
                {
                    this.FecharConexao(ref conexaoInterna);
                }
            }
        }

        /// <summary>
        /// Método responsável por retornar o valor correto dependendo do lernome.
        /// </summary>
        /// <param name="tipo_"></param>
        /// <returns></returns>
        private string TrataRetornoLernome(string tipo_)
        {
            string retorno = string.Empty;
            // Only an exact uppercase "N" yields "0". Any other type code yields "".
            if (tipo_ == "N")
            {
                retorno = "0";
            }

            return retorno;
        }

        /// <summary>
        /// Método responsável por lê o parâmetro do Monitor e retornar a informação do campo pr_valor. Só será retornado o primeiro registro
        /// pois para ler o parâmetro só deverá existir um registro.
        /// </summary>
        /// <param name="c_chave"></param>
        /// <param name="Zero"></param>
        /// <param name="nEmpresa"></param>
        /// <returns></returns>
        public string LerParametro(string c_chave, bool Zero = false, int nEmpresa = 9999)
        {
            string retorno = string.Empty;
            try
            {
                string query           = "select pr_valor from parametro where pr_chave = @chave";

                // 9999 means no company filter. If several companies hold the same key, the first
                // row the server returns is used, since no order is given.
                if (nEmpresa != 9999)
                {
                    query += " and empresa = " + nEmpresa.ToString();
                }

                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Connection = conexao;
                        command.CommandTimeout = 999;
                        AdicionaParametro(command, "@chave", c_chave);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            if (dr.Read())
                            {
                                retorno = dr.GetString(dr.GetOrdinal("pr_valor"));
                            }
                            else
                            {
                                retorno = "";
                                if (Zero)
                                {
                                    retorno = "0";
                                }
                            }
                        }
                    }
                }

                // The cache is refreshed only after a successful query, including when the key was
                // missing and "" or "0" was stored.
                if (_parametrosMemoria.ContainsKey(c_chave))
                {
                    _parametrosMemoria[c_chave] = retorno;
                }
                else
                {
                    _parametrosMemoria.Add(c_chave, retorno);
                }
                
                return retorno;
            }
            catch (Exception ex_)
            {
                if (Zero) 
                { 
                    retorno = "0"; 
                }
                else
                {
                    retorno = "";
                }

                // When the read fails, the last value this instance read for the key is preferred
                // over the default. Only the fallback is logged here; the exception itself is not
                // passed to TrataErroLog. The cache key is the parameter key alone, so nEmpresa
                // does not separate entries.
                if (_parametrosMemoria.ContainsKey(c_chave))
                {
                    Util.CriarLog("Buscando ultimo valor carregado parâmetro: " + c_chave + ".", "", "");
                    return _parametrosMemoria[c_chave];
                }

                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                return retorno;
            }
        }

        /// <summary>
        /// Método responsável por verificar se a tabela existe de acordo com o nome da tabela.
        /// </summary>
        /// <param name="nomeTabela"></param>
        /// <returns></returns>
        public bool TabelaExistente(string nomeTabela, IDbConnection conexao_ = null)
        {
            return BaseModel.TabelaExiste(nomeTabela, conexao_);
        }

        /// <summary>
        /// Método responsável por verificar se a trigger existe de acordo com o nome da trigger.
        /// </summary>
        /// <param name="nomeTrigger"></param>
        /// <returns></returns>
        public bool TriggerExistente(string nomeTrigger, IDbConnection conexao_ = null)
        {
            IDbConnection conexaoInterna = conexao_;
            if (conexaoInterna == null || conexaoInterna.State != ConnectionState.Open)
            {
                conexaoInterna = this.ConexaoBD();
            }

            try
            {
                StringBuilder query = new StringBuilder("SELECT COALESCE(COUNT(*), 0) FROM information_schema.triggers");
                query.Append(" WHERE trigger_schema = @schema");
                query.Append(" AND trigger_name = @trigger");

                using (IDbCommand IDbCommand = conexaoInterna.CreateCommand())
                {
                    IDbCommand.CommandText = query.ToString();
                    IDbCommand.Connection = conexaoInterna;
                    AdicionaParametro(IDbCommand, "@schema", Repositorio.Ini.NomeBanco);
                    AdicionaParametro(IDbCommand, "@trigger", nomeTrigger);
                    return Convert.ToInt64(IDbCommand.ExecuteScalar()) > 0;
                }
            }
            finally 
            {
                if (conexao_ == null)
                {
                    FecharConexao(ref conexaoInterna);
                }
            }
        }

        /// <summary>
        /// Método responsável por retornar se determinada procedure existe.
        /// </summary>
        /// <param name="comando"></param>
        /// <returns></returns>
        private bool ProcedureExistente(string comando)
        {
            try
            {
                // Offset 10 skips "procedure ". Names are compared upper-cased, so case does not
                // matter.
                string nomeProcedure = this.RecuperaPalavra((comando.IndexOf("procedure") + 10), comando).Replace("`", "");
                string query = @"SELECT IF( COUNT(*) = 0, 'F' , 'T' ) AS ProcedureExists";
                query += "  FROM INFORMATION_SCHEMA.ROUTINES ";
                query += "  WHERE ROUTINE_SCHEMA = @schema AND ROUTINE_TYPE = 'PROCEDURE'";
                query += "  AND UCASE(ROUTINE_NAME) = UCASE(@procedure);";

                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Connection = conexao;
                        command.CommandTimeout = 999;
                        AdicionaParametro(command, "@schema", Repositorio.Ini.NomeBanco);
                        AdicionaParametro(command, "@procedure", nomeProcedure);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            if (dr.Read())
                            {
                                return dr.GetString(0) == "T";
                            }
                        }
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }

            return false;
        }

        /// <summary>
        /// Método responsável por retornar se determinada trigger existe.
        /// </summary>
        /// <param name="comando"></param>
        /// <returns></returns>
        private bool TriggerExistente(string comando)
        {
            try
            {
                // Offset 8 is the length of "trigger " plus one. Example: "create trigger trg_x
                // before insert" gives "trg_x". Backticks are stripped before the lookup.
                string nomeTrigger = this.RecuperaPalavra((comando.IndexOf("trigger") + 8), comando).Replace("`", "");
                string query = "";
                query += " select 1 ";
                query += " from information_schema.triggers  ";
                query += " where trigger_schema = @schema";
                query += " and trigger_name = @trigger";

                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Connection = conexao;
                        command.CommandTimeout = 999;
                        AdicionaParametro(command, "@schema", Repositorio.Ini.NomeBanco);
                        AdicionaParametro(command, "@trigger", nomeTrigger);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            return dr.Read();
                        }
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Método responsável por verificar se determinado campo existe na tabela.
        /// </summary>
        /// <param name="comando"></param>
        /// <param name="posIni"></param>
        /// <returns></returns>
        private bool CampoExistente(string comando, int posIni)
        {
            try
            {
                // The table name may still carry a "mysql." or database prefix. The prefix picks
                // the schema below, and the replacements at the end leave only the bare table
                // name.
                string tabela           = this.RecuperaPalavra((comando.IndexOf("table") + 6), comando).Replace("`", "");
                string coluna           = this.RecuperaPalavra(posIni, comando).Replace("`", "");
                string nomeBanco        = Repositorio.Ini.NomeBanco;
                if (comando.Contains("mysql."))
                {
                    nomeBanco = "mysql";
                    comando.Replace("mysql.", "");
                }
                else if (comando.Contains(Repositorio.Ini.NomeBancoRepositorio.ToLower() + "."))
                {
                    nomeBanco = Repositorio.Ini.NomeBancoRepositorio;
                    comando.Replace(Repositorio.Ini.NomeBancoRepositorio + ".", "");
                }
                else if (comando.Contains(Repositorio.Ini.NomeBancoRepositorio.ToLower() + "."))
                {
                    nomeBanco = Repositorio.Ini.NomeBanco;
                    comando.Replace(Repositorio.Ini.NomeBanco + ".", "");
                }

                tabela = tabela.Replace("mysql.", "");
                tabela = tabela.Replace(Repositorio.Ini.NomeBancoRepositorio + ".", "");
                tabela = tabela.Replace(Repositorio.Ini.NomeBanco + ".", "");

                string query = @"select column_name from information_schema.columns where table_schema = @schema" +
                               " and table_name = @tabela and column_name = @coluna limit 1";

                // The query names the schema explicitly, so the default database of this
                // connection does not affect the result.
                using (IDbConnection conexao = this.ConexaoBD(BancoConexao.mysql))
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Connection = conexao;
                        command.CommandTimeout = 999;
                        AdicionaParametro(command, "@schema", nomeBanco);
                        AdicionaParametro(command, "@tabela", tabela);
                        AdicionaParametro(command, "@coluna", coluna);
                        using (IDataReader dr = command.ExecuteReader())
                        {
                            if (dr.Read())
                            {
                                if (dr.GetString(dr.GetOrdinal("column_name")).ToLower() == coluna.ToLower())
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }

            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }

            return false;
        }

        /// <summary>
        /// Método responsável por recupera a palavra recebida por parâmetro, analisada apartir da posição da palavra de referência.
        /// </summary>
        /// <param name="posIni"></param>
        /// <param name="comando"></param>
        /// <returns></returns>
        private string RecuperaPalavra(int posIni, string comando)
        {
            string retorno = "";
            char[] vetorComando = comando.ToCharArray();
            // Reading stops at a space, '(' or ';', or at the end of the text. A start past the
            // end returns "". Commas, backticks and line breaks are kept as part of the word.
            for (int i = posIni; i < vetorComando.Count(); i++)
            {
                if (vetorComando[i] == ' ' || vetorComando[i] == '(' || vetorComando[i] == ';')
                {
                    break;
                }
                retorno += vetorComando[i];
            }

            return retorno.Trim();
        }

        /// <summary>
        /// Verifica se a tabela encontra-se íntegra.
        /// </summary>
        /// <param name="nomeTabela"></param>
        /// <returns></returns>
        public bool TabelaSaudavel(string nomeTabela, string nomeBanco)
        {
            try
            {
                // Backticks inside names are doubled so each name stays one quoted identifier.
                // Example: tab`x becomes `tab``x`.
                string query = "CHECK TABLE `" + nomeBanco.Replace("`", "``") + "`.`" + nomeTabela.Replace("`", "``") + "`";

                using (IDbConnection conexao = ConexaoBD())
                {
                    using (IDataReader reader = RecuperaReader(query, conexao))
                    {
                        // CHECK TABLE may return several message rows. The table counts as healthy
                        // as soon as any row reads "ok" or "table is already up to date", and as
                        // unhealthy if none does.
                        while (reader.Read())
                        {
                            string msgText = reader.GetString(reader.GetOrdinal("Msg_text")).ToLowerInvariant();

                            if (msgText.Equals("ok") || msgText.Equals("table is already up to date")) return true;
                        }

                        return false;
                    }
                }
            }
            catch (Exception ex_)
            {
                TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Verifica se a tabela encontra-se íntegra.
        /// </summary>
        /// <param name="nomeTabela"></param>
        /// <returns></returns>
        public bool TabelaSaudavel(string nomeTabela)
        {
            try
            {
                return TabelaSaudavel(nomeTabela, Repositorio.Ini.NomeBanco);
            }
            catch (Exception ex_)
            {
                TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Repara uma tabela do banco de dados
        /// </summary>
        /// <param name="nomeTabela">Tabela que será reparada</param>
        /// <param name="options">Opcoes para serem executadas na reparacao da tabela</param>
        /// <param name="nomeBanco">Banco onde a tabela sera reparada</param>
        /// <returns>True se reparou com sucesso</returns>
        public bool RepararTabela(string nomeTabela, string options, string nomeBanco)
        {
            try
            {
                string query = "REPAIR TABLE `" + nomeBanco.Replace("`", "``") + "`.`" + nomeTabela.Replace("`", "``") + "` ";

                // options are appended verbatim after the table name, for example "QUICK" or
                // "USE_FRM". A null value throws on Trim, which the catch below turns into false.
                if (options.Trim().Length > 0)
                    query += options;

                using (IDbConnection conexao = ConexaoBD())
                {
                    using (IDataReader reader = RecuperaReader(query, conexao))
                    {
                        while (reader.Read())
                        {
                            // Success needs a message row whose text is exactly "ok", ignoring
                            // case.
                            if (reader.GetString(reader.GetOrdinal("Msg_text")).ToLowerInvariant().Equals("ok")) return true;
                        }

                        return false;
                    }
                }
            }
            catch (Exception ex_)
            {
                TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                // Unlike TabelaSaudavel, a repair failure is logged and returned as false instead
                // of being thrown.
                return false;
            }
        }

        /// <summary>
        /// Repara uma tabela do banco de dados
        /// </summary>
        /// <param name="nomeTabela">Tabela que será reparada</param>
        /// <param name="options">Opcoes para serem executadas na reparacao da tabela</param>
        /// <returns>True se reparou com sucesso</returns>
        public bool RepararTabela(string nomeTabela, string options)
        {
            return this.RepararTabela(nomeTabela, options, Repositorio.Ini.NomeBanco);
        }

        /// <summary>
        /// Recupera o nome de uma tabela temporária que ainda não exista
        /// </summary>
        /// <returns>O nome da tabela temporária</returns>
        public string RetornaNomeTabelaTemporaria()
        {
            return this.RetornaNomeTabelaTemporaria(null);
        }

        /// <summary>
        /// Recupera o nome de uma tabela temporária que ainda não exista
        /// </summary>
        /// <returns>O nome da tabela temporária</returns>
        public string RetornaNomeTabelaTemporaria(string prefixo)
        {
            // se não indicar o prefixo, usa tabtemp mesmo
            string _prefixo = string.IsNullOrWhiteSpace(prefixo) ? "tabtemp" : prefixo;
            // gera adiciona números aleatórios ao final da tabela até que o nome seja único

            Random rnd              = new Random();
            string aleatorio;
            string tab;

            // The loop retries until no table with the name exists. It has no retry limit, and the
            // name is not reserved between this check and the caller's CREATE.
            do
            {
                // NextDouble() * 1e15 lies in [0, 1e15) and is formatted as a zero-padded integer.
                // Substring(0, 15) caps it at 15 digits even when rounding reaches
                // 1000000000000000. Example: 0.000001 gives "000001000000000", so the default name
                // is "tabtemp" plus 15 digits, 22 characters.
                aleatorio = string.Format("{0:000000000000000}", rnd.NextDouble() * 1000000000000000.0).Substring(0, 15);
                tab = _prefixo + aleatorio;
            }
            while (this.TabelaExistente(tab));

            return tab;
        }
        
        #region RecuperaReader

        /// <summary>
        /// Recupera o objeto IDataReader para leitura da query passada por parâmetro.
        /// </summary>
        /// <param name="query">SQL Commando</param>
        /// <param name="conexao">ID Conexão do servidor MySQL</param>
        /// <param name="timeOut">Tempo limite para Query</param>
        /// <param name="commandBehavior">Comportamente de comando para fechamento</param>
        /// <returns>>Objeto IDataReader que servira para consulta do DataReader</returns>
        public IDataReader RecuperaReader(string query, IDbConnection conexao, int timeOut = -1, CommandBehavior commandBehavior = CommandBehavior.Default)
        {
            IDataReader dataReader = null;
            try
            {
                //Recuperar a instância do Comando que irá ser executado na conexão do Banco de dados..
                using (IDbCommand command   = conexao.CreateCommand())
                {
                    command.CommandText     = query;
                    command.Connection      = conexao;

                    //Verifica se não foi passado timeOut
                    if (timeOut == -1)
                        command.CommandTimeout  = 999;
                    else
                        command.CommandTimeout  = timeOut;

                    if (commandBehavior == CommandBehavior.Default)
                    {
                        // The returned reader belongs to the caller, who must dispose it before
                        // running another command on the same connection. MySql.Data allows one
                        // open reader per connection. Pass CommandBehavior.CloseConnection to have
                        // disposing the reader also close the connection.
                        dataReader          = command.ExecuteReader();
                    }
                    else
                    {
                        dataReader          = command.ExecuteReader(commandBehavior);
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod(), "Query: " + query);
                throw;
            }
            return dataReader;
        }

        /// <summary>
        /// Recupera o objeto IDataReader para leitura da query passada por parâmetro.
        /// </summary>
        /// <param name="query">SQL Commando</param>
        /// <param name="conexao">ID Conexão do servidor MySQL</param>
        /// <param name="commandBehavior">Comportamente de comando para fechamento</param>
        /// <returns>Objeto IDataReader que servira para consulta do DataReader</returns>
        public async Task<IDataReader> RecuperaReaderAsync(string query, IDbConnection conexao, CommandBehavior commandBehavior = CommandBehavior.Default)
        {
            IDataReader dataReader = null;
            try
            {
                // The connection must be a MySqlConnection, or the cast throws and is logged and
                // rethrown below. No CommandTimeout is set here, so the library default applies
                // rather than 999.
                MySqlConnection connLocal = (MySqlConnection)conexao;
                //Recuperar a instância do Comando que irá ser executado na conexão do Banco de dados..
                using (MySqlCommand command = connLocal.CreateCommand())
                {
                    command.CommandText = query;
                    command.Connection = connLocal;
                    if (commandBehavior == CommandBehavior.Default)
                    {
                        dataReader = await command.ExecuteReaderAsync();
                    }
                    else
                    {
                        dataReader = await command.ExecuteReaderAsync(commandBehavior);
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod(), "Query: " + query);
                throw;
            }
            return dataReader;
        }

        /// <summary>
        /// Busca o nome do banco do emuns informado.
        /// </summary>
        /// <param name="bancoConexao_">Banco de conexão que se deseja buscar.</param>
        /// <returns>Nome do banco Repositorio ou Velrivel</returns>
        public string RecuperaNomeBanco(BancoConexao bancoConexao_)
        {
            // Any value other than velrivel maps to "mysql" locally and to "repositorio" in the
            // cloud.
            string retorno = "";
            if (bancoConexao_ == BancoConexao.velrivel)
            {
                retorno = Repositorio.Ini.NomeBanco;
            }
            else
            {
                retorno = "mysql";
                if (Repositorio.Ini.LinearCloud)
                {
                    retorno = "repositorio";
                }
            }

            return retorno;
        }

        /// <summary>
        /// Executa instrução SQL
        /// </summary>
        /// <param name="query_"></param>
        /// <param name="retornaErroExecucao_"></param>
        /// <param name="conexao_"></param>
        /// <returns></returns>
        public bool ExecutaInstrucaoSQL(string query_, bool retornaErroExecucao_ = false, IDbConnection conexao_ = null)
        {
            // Every failure in the overload below rethrows, so this returns true or throws.
            return this.ExecutaInstrucaoSQL(query_, conexao_, retornaErroExecucao_).ExecutadocomExito;
        }

        /// <summary>
        /// Executa instrução SQL
        /// </summary>
        /// <param name="query_"></param>
        /// <param name="conexao_"></param>
        /// <param name="retornaErroExecucao_"></param>
        /// <param name="timeOut_"></param>
        /// <returns></returns>
        public hExecucao ExecutaInstrucaoSQL(string query_, IDbConnection conexao_, bool retornaErroExecucao_ = false, 
                                             int timeOut_ = -1)
        {
            hExecucao executado = new hExecucao();
            executado.QueryExecucao = new StringBuilder(query_);

            IDbConnection conexaoInterna = conexao_;
            if (conexaoInterna == null || conexaoInterna.State != ConnectionState.Open)
            {
                conexaoInterna = this.ConexaoBD();
            }

            try
            {
                using (IDbCommand command   = conexaoInterna.CreateCommand())
                {
                    command.CommandText     = query_;
                    if (timeOut_.Equals(-1))
                    {
                        command.CommandTimeout  = 999;
                    }
                    else
                    {
                        command.CommandTimeout = timeOut_;
                    }
                    command.Connection      = conexaoInterna;
                    command.ExecuteNonQuery();
                }

                executado.ExecutadocomExito     = true;
            }
            catch (Exception exQuery)
            {
                executado.Exception             = exQuery;
                // With retornaErroExecucao_ set, only errors that PermiteExecucaoQuery does not
                // treat as expected are logged and wrapped in MonitorException. Expected ones
                // ("already exists", "duplicate column" and the like) and every error when the
                // flag is false are rethrown unchanged and not logged here.
                if (retornaErroExecucao_ && PermiteExecucaoQuery(exQuery.Message))
                {
                    this.TrataErroLog(exQuery, MethodBase.GetCurrentMethod(), "Query: " + query_);
                    throw new MonitorException(exQuery.Message);
                }
                else
                {
                    throw;
                }
            }
            finally
            {
                if (conexao_ == null)
                {
                    this.FecharConexao(ref conexaoInterna);
                }
            }

            return executado;
        }

        /// <summary>
        /// Carregar configurações.
        /// </summary>
        public bool CarregaConfiguracoes()
        {
            try
            {
                if (Repositorio.ConfiguracoesCarregadas) { return true; }
                ServiceInjector.InstanciaServicos();
                VelriVelIni.Start(null);
                if (!Repositorio.ConfiguracoesCarregadas)
                {
                    // If settings are still not loaded after the start, the process ends with exit
                    // code 0. Callers therefore never see false; this returns true, throws or
                    // exits.
                    Environment.Exit(0);
                }
                return true;
            }
            catch 
            {
                throw;
            }
        }

        /// <summary>
        /// Recupera o nome do serviço do monitor.
        /// </summary>
        /// <returns>Nome do serviço.</returns>
        public string RecuperaNomeServicoMonitor()
        {
            //Recuperar e retornar o nome do serviço do monitor corretamente..
            string retorno = Repositorio.Ini.NomeServicoMonitor;
            try
            {
                if (Repositorio.Ini.LinearCloud)
                {
                    // In the cloud setup the service name gets "_" plus the CNPJ, for example
                    // "name_cnpj". A null CNPJ leaves a trailing "_". If the lookup throws, the
                    // error is logged and the unsuffixed name is returned.
                    retorno = string.Format("{0}_{1}", retorno, this.RecuperaCnpj());
                }
            }
            catch (Exception exServico)
            {
                this.TrataErroLog(exServico, MethodBase.GetCurrentMethod());
            }

            return retorno;
        }

        /// <summary>
        /// Método que atualiza o parâmetro informado com o valor novo.
        /// </summary>
        /// <param name="c_chave"></param>
        /// <param name="novoValor"></param>
        /// <param name="nEmpresa"></param>
        /// <returns></returns>
        public bool AtualizaParametro(string c_chave, string novoValor, int nEmpresa = 9999)
        {
            try
            {
                string query           = "";

                using (IDbConnection conexao = this.ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        query = "update parametro set pr_valor = @novoValor where pr_chave = @chave";

                        // With 9999 the key is updated for every company that holds it.
                        if (nEmpresa != 9999)
                        {
                            query += " and empresa = " + nEmpresa.ToString();
                        }

                        IDbDataParameter parametroValor = command.CreateParameter();
                        parametroValor.ParameterName = "@novoValor";
                        parametroValor.Value = novoValor ?? string.Empty;
                        command.Parameters.Add(parametroValor);

                        IDbDataParameter parametroChave = command.CreateParameter();
                        parametroChave.ParameterName = "@chave";
                        parametroChave.Value = c_chave ?? string.Empty;
                        command.Parameters.Add(parametroChave);

                        command.Connection      = conexao;
                        command.CommandText     = query;
                        command.CommandType     = CommandType.Text;
                        command.ExecuteNonQuery();
                    }
                }


                // True means the statement ran, even if no row matched. A missing key is not
                // created, and the in-memory cache of LerParametro is not updated.
                return true;
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        /// <summary>
        /// Recupera o valor default da variável.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public T RetornoDefaultVariavel<T>()
        {
            #pragma warning disable IDE0002
            switch (Type.GetTypeCode(typeof(T)))
            {
                case TypeCode.SByte:
                case TypeCode.Byte:
                case TypeCode.Int16:
                case TypeCode.UInt16:
                case TypeCode.Int32:
                case TypeCode.UInt32:
                case TypeCode.Int64:
                case TypeCode.UInt64:
                case TypeCode.Single:
                case TypeCode.Double:
                case TypeCode.Decimal:
                    return (T)Convert.ChangeType(0, typeof(T));
                case TypeCode.Boolean:
                    return (T)Convert.ChangeType(false, typeof(T));
                case TypeCode.DateTime:
                    // 1899-12-31 stands in for an empty date, not DateTime.MinValue.
                    return (T)Convert.ChangeType(new DateTime(1899, 12, 31), typeof(T));
                case TypeCode.Object:
                    // ChangeType with null and typeof(object) returns null.
                    return (T)Convert.ChangeType(null, typeof(T));
                default:
                    return (T)Convert.ChangeType(string.Empty, typeof(T));
            }
            #pragma warning restore IDE0002
        }

        /// <summary>
        /// Obtém o valor default da variável de acordo com o tipo informado
        /// </summary>
        /// <param name="tipoVariavel_">Ex: System.String</param>
        /// <returns></returns>
        public object RetornoDefaultVariavel(string tipoVariavel_)
        {
            // Only the first three letters of the type name are used, case-insensitively. The name
            // must be at least 3 characters or Substring throws. Every numeric prefix, including
            // "dec", "dou" and "sin", returns a boxed int 0, not a value of the named type.
            // Example: "Decimal" gives (int)0.
            switch (tipoVariavel_.Substring(0, 3).ToLower())
            {
                case "int":
                case "sby":
                case "dec":
                case "sin":
                case "uin":
                case "dou":
                    return RetornoDefaultVariavel<int>();
                case "boo":
                    return RetornoDefaultVariavel<bool>();
                case "dat":
                    return RetornoDefaultVariavel<DateTime>();
                case "obj":
                    return RetornoDefaultVariavel<object>();
                case "tim":
                    return new TimeSpan();
                // The "byt" prefix covers both Byte and Byte[], so both get an empty byte array.
                case "byt":
                    return new byte[0] { };
                default:
                    return RetornoDefaultVariavel<string>();
            }
        }

        /// <summary>
        /// Retorna se existe registro no Reader com dados.
        /// </summary>
        /// <param name="reader_"></param>
        /// <returns></returns>
        public bool HasRow(IDataReader reader_)
        {
            return ((MySqlDataReader)reader_).HasRows;
        }

        /// <summary>
        /// Verifica se determinada coluna existe no reader passado por parâmetro.
        /// </summary>
        /// <param name="dr">Objeto reader.</param>
        /// <param name="columnName">Nome do campo verificado pela existência.</param>
        /// <returns>Booleano</returns>
        public bool ColunaExisteReader(IDataReader dr, string columnName)
        {
            for (int i = 0; i < dr.FieldCount; i++)
            {
                if (dr.GetName(i).Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Recupera o campo através do nome informado.
        /// </summary>
        /// <param name="dr_">IDataReader.</param>
        /// <param name="nomeCampo_">Nome do campo a ser localizado.</param>
        /// <returns></returns>
        public object RecuperaCampoReader(IDataReader dr_, string nomeCampo_)
        {
            // If no column matches, index 0 is kept, and the first column's type and null check
            // are used.
            int localizaCampo = 0;
            for (int i = 0; i < dr_.FieldCount; i++)
            {
                if (string.Equals(dr_.GetName(i), nomeCampo_, StringComparison.OrdinalIgnoreCase))
                {
                    localizaCampo = i;
                    break;
                }
            }

            object retorno = RetornoDefaultVariavel(dr_.GetFieldType(localizaCampo).Name);
            try
            {
                // A reader with no rows or a NULL field yields the type default. HasRows does not
                // show whether Read() was called, so the caller must position the reader first.
                if (!HasRow(dr_) || DBNull.Value.Equals(((MySqlDataReader)dr_)[dr_.GetName(localizaCampo)])) return retorno;

                string tipoCampo = dr_.GetFieldType(localizaCampo).Name.ToLower(CultureInfo.CurrentCulture);
                switch (tipoCampo)
                {
                    case "int16":
                        short valorShort = dr_.GetInt16(dr_.GetOrdinal(nomeCampo_));
                        // A SMALLINT is returned as a short only when it is above 1. A value of 0
                        // or 1 comes back as a bool, and so does any negative value. Example: 5
                        // gives (short)5, 1 gives true, 0 gives false, -3 gives true. Callers must
                        // handle both boxed types.
                        if (valorShort > 1)
                        {
                            return valorShort;
                        }
                        return !valorShort.Equals((short)0);
                    case "int32":
                        return dr_.GetInt32(dr_.GetOrdinal(nomeCampo_));
                    case "int64":
                    case "uint16":
                    case "uint32":
                    case "uint64":
                        return dr_.GetInt64(dr_.GetOrdinal(nomeCampo_));
                    case "byte[]":
                        return (byte[])((MySqlDataReader)dr_)[nomeCampo_];
                    case "byte":
                        return dr_.GetByte(dr_.GetOrdinal(nomeCampo_));
                    case "single":
                    case "decimal":
                        return dr_.GetDecimal(dr_.GetOrdinal(nomeCampo_));
                    case "bool":
                    case "boolean":
                        return dr_.GetBoolean(dr_.GetOrdinal(nomeCampo_));
                    case "double":
                        return dr_.GetDouble(dr_.GetOrdinal(nomeCampo_));
                    case "time":
                    case "datetime":
                        return dr_.GetDateTime(dr_.GetOrdinal(nomeCampo_));
                    case "timespan":
                        // TimeSpan columns are read as text and parsed, so the value must be in
                        // TimeSpan.Parse format, for example "12:30:00".
                        return TimeSpan.Parse(dr_.GetString(dr_.GetOrdinal(nomeCampo_)));
                    default:
                        return dr_.GetString(dr_.GetOrdinal(nomeCampo_));
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod(), "Nome Campo: " + nomeCampo_);
                throw;
            }
        }

        /// <summary>
        /// Recupear a DataTablee através da query passada.
        /// </summary>
        /// <param name="query_"></param>
        /// <param name="conexao_"></param>
        /// <returns></returns>
        public DataTable RecuperaDataTable(string query_, IDbConnection conexao_)
        {
            #pragma warning disable IDE0068
            DataTable retorno = new DataTable();
            using (MySqlDataAdapter adapter = new MySqlDataAdapter(query_, (MySqlConnection)conexao_))
            #pragma warning restore IDE0068
            {
              // Fill opens the connection if it is closed and returns it to the closed state
              // afterwards. An open connection is left open.
              adapter.Fill(retorno);
              adapter.Dispose();
            }
            return retorno;
        }

        /// <summary>
        /// Método que recupera o último id gerado baseando-se no comando.
        /// </summary>
        /// <param name="command">Comando utilizado no insert.</param>
        /// <returns>Id da insersão.</returns>
        public long RecuperaLastId(IDbCommand command)
        {
            return ((MySqlCommand)command).LastInsertedId;
        }

        /// <summary>
        /// Método que retorna o último id gerado para o monitor.
        /// </summary>
        /// <param name="conexao_">Conexão Mysql</param>
        /// <returns>Inteiro</returns>
        public long RecuperaLastId(IDbConnection conexao_)
        {
            long retorno = 0;
            try
            {
                // LAST_INSERT_ID() is kept per connection. conexao_ must be the same connection
                // that ran the insert, with no other insert run on it in between.
                string query            = "select last_insert_id() as last_id";

                using (IDataReader dr = this.RecuperaReader(query, conexao_))
                {
                    if (dr.Read())
                    {
                        retorno = Convert.ToInt64(this.RecuperaCampoReader(dr, "last_id"));
                    }
                }
            }
            catch (Exception ex_)
            {
                this.TrataErroLog(ex_, MethodBase.GetCurrentMethod());
                throw;
            }
            return retorno;
        }

        #endregion

        /// <summary>
        /// Abre log de erro.
        /// </summary>
        /// <param name="ex_">Exceção gerada pelo monitor.</param>
        /// <param name="metodo_">Método que ocorreu.</param>
        /// <param name="observacoes_">Observações.</param>
        public void TrataErroLog(Exception ex_, MethodBase metodo_, string observacoes_ = null)
        {
            Repositorio.LinearSeguranca.Funcoes.Excecao(ex_, metodo_, observacoes_);
        }

        /// <summary>
        /// Método responsável por verificar se existe campo na tabela, utilizando o estilo leve de verificação
        /// de campo, para evitar erros de lentidão.
        /// </summary>
        /// <param name="tabela_">Nome da tabela</param>
        /// <param name="nomeCampo_">Nome do campo</param>
        /// <param name="bancoConexao_">Banco de conexão</param>
        /// <returns>Existe ou não o campo na tabela</returns>
        public bool ExisteCampoTabela(string tabela_, string nomeCampo_, BancoConexao bancoConexao_ = BancoConexao.velrivel)
        {
            bool retorno = false;
            // An empty table name returns false without opening a connection.
            if (!string.IsNullOrEmpty(tabela_))
            {
                StringBuilder query = new StringBuilder("select coalesce(count(*),0) registros from information_schema.columns ");
                query.Append(" where table_schema = @schema");
                query.Append(" and table_name = @tabela");
                query.Append(" and column_name = @coluna");

                using (IDbConnection conexao = ConexaoBD())
                {
                    using (IDbCommand command = conexao.CreateCommand())
                    {
                        command.CommandText = query.ToString();
                        // The schema comes from RecuperaNomeBanco, so bancoConexao_ decides which
                        // database is searched, whichever connection is opened.
                        AdicionaParametro(command, "@schema", this.RecuperaNomeBanco(bancoConexao_));
                        AdicionaParametro(command, "@tabela", tabela_);
                        AdicionaParametro(command, "@coluna", nomeCampo_);
                        retorno = Convert.ToInt32(command.ExecuteScalar()) > 0;
                    }
                }
            }
            return retorno;
        }

        /// <summary>
        /// Método responsável por verificar se existe campo na tabela, utilizando o estilo leve de verificação
        /// de campo, para evitar erros de lentidão.
        /// </summary>
        /// <param name="tabela">Nome da tabela</param>
        /// <param name="nomeCampo">Nome do campo</param>
        /// <param name="conexao">Conexão de banco</param>
        /// <returns>Existe ou não o campo na tabela</returns>
        public bool ExisteCampoTabela_Leve(string tabela, string nomeCampo, IDbConnection conexao, BancoConexao bancoConexao = BancoConexao.velrivel)
        {
            // An empty table name returns false without a query. A table that does not exist makes
            // SHOW COLUMNS throw, and the table is resolved against the connection's current
            // database.
            if (string.IsNullOrEmpty(tabela))
            {
                return false;
            }

            bool retorno = false;
            StringBuilder query = new StringBuilder("SHOW COLUMNS FROM ").Append(tabela);

            using (IDbCommand command = conexao.CreateCommand())
            {
                command.CommandText = query.ToString();
                using (IDataReader reader_ = command.ExecuteReader())
                {
                    while (reader_.Read())
                    {
                        // Column 0 of SHOW COLUMNS is the field name, compared ignoring case.
                        if (string.Equals(reader_.GetString(0), nomeCampo, StringComparison.OrdinalIgnoreCase))
                        {
                            retorno = true;
                        }
                    }
                }
            }
            return retorno;
        }

        #region Métodos privados

        /// <summary>
        /// Adiciona um parâmetro ao comando informado.
        /// </summary>
        /// <param name="command">Comando que receberá o parâmetro.</param>
        /// <param name="nome">Nome do parâmetro.</param>
        /// <param name="valor">Valor do parâmetro.</param>
        private static void AdicionaParametro(IDbCommand command, string nome, object valor)
        {
            IDbDataParameter parametro = command.CreateParameter();
            parametro.ParameterName = nome;
            // Null becomes an empty string, not DBNull. A condition such as "pr_chave = @chave"
            // then compares with '' instead of matching nothing.
            parametro.Value = valor ?? string.Empty;
            command.Parameters.Add(parametro);
        }

        /// <summary>
        /// Certifica que a Query atual pode ser retornado erro na execução.
        /// </summary>
        /// <param name="query_"></param>
        /// <returns></returns>
        private bool PermiteExecucaoQuery(string query_)
        {
            // The argument is the exception message. The "yet support" message counts as expected
            // only when that message also contains "create trigger". ExisteTextoString ignores
            // case, so "Can't DROP" also matches "can't drop".
            if (this.ExisteTextoString(query_, "yet support") && query_.ToLower().IndexOf("create trigger") > -1)
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "trigger does"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "duplicate column"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "already exists"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "Can't DROP"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "Duplicate key"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "doesn't exist"))
            {
                return false;
            }
            if (this.ExisteTextoString(query_, "Duplicate entry"))
            {
                return false;
            }

            // Any other message returns true, so the caller logs it and raises MonitorException.
            return true;
        }

        #endregion
    }
}
