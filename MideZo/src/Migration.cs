using MideZo.Core;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Timers;
using EvneNex.DB;
using static MideZo.Core.GerenciaProcessos;

namespace MideZo
{
    /// <summary>
    /// Startup database upkeep: table integrity checks, numbered scripts tracked in the migration
    /// table, and a one-shot background step that runs only on server machines.
    /// </summary>
    public class Migration
    {
        /// <summary>
        /// Executa Migrations
        /// </summary>
        public static void Executar()
        {
            try
            {
                // Must precede RetornaExecutados, because it ends with
                // Scripts.CriarTabelaMigration.
                VerificaIntegridadeTabelas();

                List<int> listaExecutados = RetornaExecutados();

                // Only scripts not marked executado = 1 run, in ascending Id order, so failed ones
                // are retried on every start. E.g. with {1, 2, 4} executed and scripts 1–5
                // present, 3 runs, then 5.
                var listaScripts = new Scripts().Collection.Where(t => !listaExecutados.Contains(t.Id)).OrderBy(t => t.Id).ToList();

                foreach (Script item in listaScripts)
                {
                    ExecutarScript(item);
                }
            }
            catch (Exception) 
            {
                throw;
            }
        }


        /// <summary>
        /// Static, so the timer stays referenced until its single tick has run.
        /// </summary>
        private static System.Timers.Timer timerInicializaBackground;

        /// <summary>
        /// Executa Processos BackGround
        /// </summary>
        public static void ExecutarTimers()
        {
            // Elapsed runs on a thread-pool thread about one second later, apart from the caller.
            // The handler disables the timer, so the work runs once.
            timerInicializaBackground = new System.Timers.Timer();
            timerInicializaBackground.Elapsed += ProcessosEmBackgroundEvent;
            timerInicializaBackground.Interval = 1000; // 1 segundo
            timerInicializaBackground.Enabled = true;
        }

        /// <summary>
        /// Valida e, quando necessário, recupera a integridade das tabelas do sistema.
        /// </summary>
        public static void VerificaIntegridadeTabelas()
        {
            try
            {

                DBHelper.CarregaConfiguracoes();

                // The db1 fixes for help_gman run inside IntegridadeHelpGman. Only its
                // repository-side queries come back here and run together with the control fix.
                List<string> queriesPendentes = new List<string>();
                queriesPendentes.AddRange(IntegridadeHelpGman());
                queriesPendentes.AddRange(IntegridadeControl());

                if (queriesPendentes.Count > 0)
                {
                    ExecutarQueriesPendentes(queriesPendentes);
                }

                IntegridadeMonitorProcessamentosTarefas();

                Scripts.CriarTabelaMigration();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Errors are logged, not rethrown. Any failure skips the remaining steps, including
        /// starting the API service. The timer is stopped in finally, so nothing retries until the
        /// next start.
        /// </summary>
        private static void ProcessosEmBackgroundEvent(object source, ElapsedEventArgs e)
        {

            // Desabilita o timer
            timerInicializaBackground.Enabled = false;

            // Controla as funções que roda apenas em servidores
            try
            {
                // On non-server machines the handler only stops the timer.
                if (LinearMonitorCommons.Helper.MaquinaServidor())
                {
                    CriarTriggers();
                    DeletarArquivosObsoletos();
                    LinearMonitorCommons.Helper.RegistrarDLL();


                    Util.IniciarServicoWSLinear(
                        DBHelper.LerNome("wslinear_configuracoes", null, "base_url", "C"),
                        true);
                }
            }
            catch (Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
            }
            finally
            {
                // Para o timer
                timerInicializaBackground.Stop();
            }
        }

        /// <summary>
        /// Deleta arquivos obsoletos em diretórios específicos.
        /// </summary>
        private static void DeletarArquivosObsoletos()
        {
            // Missing files are skipped. An IOException, such as a file in use, is logged and ends
            // the loop early. Other exceptions, like UnauthorizedAccessException, reach the
            // background handler and cancel its later steps.
            try
            {
                // Diretório base do aplicativo
                string caminhoDiretorioBase = AppDomain.CurrentDomain.BaseDirectory;

                // Lista apenas com os nomes dos arquivos a serem deletados
                List<string> arquivosParaDeletar = new List<string>();

                // Adiciona o nome do arquivo a ser deletado da  pasta wslinnear
                arquivosParaDeletar.Add("DorveTo.dll");
                arquivosParaDeletar.Add("DorveTo.dll.config");

                // Percorre a lista de nomes de arquivos a serem deletados
                foreach (string nomeArquivo in arquivosParaDeletar)
                {
                    // Monta o caminho completo do arquivo
                    string caminhoArquivo = System.IO.Path.Combine(caminhoDiretorioBase, nomeArquivo);

                    // Verifica se o arquivo existe
                    if (System.IO.File.Exists(caminhoArquivo))
                    {
                        // Se o arquivo existir, deleta o arquivo
                        System.IO.File.Delete(caminhoArquivo);
                    }
                }
            }
            catch (System.IO.IOException ioEx)
            {
                // Captura e loga exceções de E/S (Input/Output)
                LinearMonitorCommons.TrataErro.Excecao(ioEx);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Valida e, quando necessário, recupera a integridade das informações da tabela help_gman.
        /// A intenção da integridade é garantir que sempre teremos um registro de configuração do serviço.
        /// </summary>
        /// <returns>Retorna uma lista de queries SQL se existir alguma correção de integridade a ser feita.
        /// Do contrário, retorna uma lista vazia.</returns>
        private static List<string> IntegridadeHelpGman()
        {
            // Besides returning queries, this creates the control table and applies the db1 column
            // and row fixes itself. Only queries built by PopularHelpGmanMySql are returned.
            List<string> queriesPendentes = new List<string>();
            // Used only for the update queued when service_environment is added.
            var env = CriptografiaHelper.Criptografar("0");

            Scripts.CriaTabelaControleMonitor();

            // Each ALTER is queued only when DBHelper.ExecucaoPermitida accepts that exact text,
            // so the checked and executed statements stay identical. customer_id is added at once,
            // since the customer_id fix and the lookups below read it before the queue runs.
            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_CUSTOMER_ID))
            {
                ExecutarQueriesPendentes(new List<string> { Scripts.SQL_HELPGMAN_CUSTOMER_ID });
            }

            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_SERVERKEY_TYPE))
            {
                queriesPendentes.Add(Scripts.SQL_HELPGMAN_SERVERKEY_TYPE);
            }

            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_HEALTH_CHECK_STARTED_AT))
            {
                queriesPendentes.Add(Scripts.SQL_HELPGMAN_HEALTH_CHECK_STARTED_AT);
            }

            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_HEALTH_CHECK_ENABLED))
            {
                queriesPendentes.Add(Scripts.SQL_HELPGMAN_HEALTH_CHECK_ENABLED);
            }

            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_VERSION))
            {
                queriesPendentes.Add(Scripts.SQL_HELPGMAN_VERSION);
            }

            if (DBHelper.ExecucaoPermitida(Scripts.SQL_HELPGMAN_SERVICE_ENVIRONMENT))
            {
                var updtEnvironment = "update help_gman set service_environment = '" + env + "' where customer_id = '" + DBHelper.RecuperaCnpj() + "'";

                queriesPendentes.Add(Scripts.SQL_HELPGMAN_SERVICE_ENVIRONMENT);
                // Queued right after the ALTER, so the column exists when the update runs. Only
                // rows whose customer_id equals RecuperaCnpj() change.
                queriesPendentes.Add(updtEnvironment);
            }

            if (DBHelper.TabelaExistente("help_gman"))
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Runs immediately, before the queued statements. Rows without customer_id are
                    // thus taken over by the current CNPJ before the lookups that match on it.
                    DBHelper.ExecutaInstrucaoSQL($"update help_gman set customer_id = '{DBHelper.RecuperaCnpj()}' where customer_id is null", false, conexao);
                    // Rows with NULL in token, active or enabled are kept, since comparisons with
                    // NULL are never true in MySQL.
                    DBHelper.ExecutaInstrucaoSQL("delete from help_gman where token <> '' and active <> 1 and enabled <> 1 ", false, conexao);
                }
            }

            // Runs after the customer_id fix, so taken-over rows count as existing. Adds at most
            // one query.
            PopularHelpGman(queriesPendentes);

            // Executa as queries pendentes
            ExecutarQueriesPendentes(queriesPendentes);

            // The db1 queries have already run here, which PopularHelpGmanMySql relies on: its
            // CREATE ... SELECT copies rows from NomeBanco's help_gman.
            queriesPendentes.Clear();

            PopularHelpGmanMySql(queriesPendentes);

            return queriesPendentes;

        }

        /// <summary>
        /// Keeps one db1 row for the current CNPJ: an existing row wins, else the repository row is
        /// copied, else a default row is inserted.
        /// </summary>
        private static void PopularHelpGman(List<string> queriesPendentes)
        {
            if (PossuiRegistroHelpGman())
            {
                return;
            }

            // Se no db1 não possuir nenhum registro e existir registro no db2, faz o scrip selecionando no db1 e popula com base no db2.
            if (PossuiRegistroHelpGmanMySql())
            {
                 // The id is copied too, so both tables hold the row under the same id. Columns
                 // not listed take their defaults.
                 var scriptH1 = $@"INSERT INTO help_gman(id, token, server_key, active, running, server_name, permissions, enabled, customer_id, serverkey_type, service_environment)
                                SELECT id, token, server_key, active, running, server_name, permissions, enabled, customer_id, serverkey_type, service_environment 
                                FROM {EvneNex.Repositorio.Ini.NomeBancoRepositorio}.help_gman 
                                WHERE customer_id = '{DBHelper.RecuperaCnpj()}'";

                queriesPendentes.Add(scriptH1);

                return;
            }

            var env = CriptografiaHelper.Criptografar("0");

            // Se não possuir registro no db1 e o banco do repositório seja NomeBancoRepositorio = NomeBanco(mesma base de dados) faz o insert no db1.
            var insertH1 = $"insert into help_gman(id, service_environment,customer_id) values (null, '{env}','{DBHelper.RecuperaCnpj()}')";
            queriesPendentes.Add(insertH1);
        }

        /// <summary>
        /// Makes sure the repository database has a help_gman row for the current CNPJ. Checks use
        /// a db2 connection, but the queued queries run over db1 and reach the repository through
        /// schema-qualified names.
        /// </summary>
        private static void PopularHelpGmanMySql(List<string> queriesPendentes)
        {
            // Se possuir registro do CNPJ no db2 finalizo o método.
            if (PossuiRegistroHelpGmanMySql())
            {
                return;
            }

            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.repositorio))
                {

                    if (!DBHelper.TabelaExistente("help_gman", conexao))
                    {
                        // Creates the table from this CNPJ's rows, with id declared as
                        // AUTO_INCREMENT primary key. The other columns take the types of the
                        // selected data.
                        var scriptH2 = $@"CREATE TABLE IF NOT EXISTS {EvneNex.Repositorio.Ini.NomeBancoRepositorio}.help_gman 
                                      (id INT(10) NOT NULL AUTO_INCREMENT, PRIMARY KEY(id)) ENGINE={EvneNex.Repositorio.Ini.Engine}
                                       SELECT * FROM {EvneNex.Repositorio.Ini.NomeBanco}.help_gman 
                                       WHERE customer_id = '{DBHelper.RecuperaCnpj()}'";

                        queriesPendentes.Add(scriptH2);
                    }
                }
            }
            catch
            {
                throw;
            }

            // Atua como um teste se o registro existir no banco de repositório.
            // When the table was missing, the CREATE above already copies db1's row for the CNPJ,
            // so the insert is queued only if db1 has none.
            if (!PossuiRegistroHelpGmanMySql() && (queriesPendentes.Count == 0 || !PossuiRegistroHelpGman()))
            {
                // Checked before any queued query runs, so a missing table reads as no row here
                // and the insert is queued after the CREATE.
                var env = CriptografiaHelper.Criptografar("0");

                // Se o db1 = db2, poderei inserir um registro.
                var insert = $"insert into {EvneNex.Repositorio.Ini.NomeBancoRepositorio}.help_gman(id, service_environment,customer_id) values (null, '{env}','{DBHelper.RecuperaCnpj()}')";
                queriesPendentes.Add(insert);
            }

        }


        /// <summary>
        /// Valida e, quando necessário, recupera a integridade das informações da tabela control.
        /// </summary>
        /// <returns>Retorna uma lista de queries SQL se existir alguma correção de integridade a ser feita.
        /// Do contrário, retorna uma lista vazia.</returns>
        private static List<string> IntegridadeControl()
        {
            List<string> queriesPendentes = new List<string>();

            // Adds at most one query: SQL_CONTROL_LICENSE, when ExecucaoPermitida accepts it.
            if (DBHelper.ExecucaoPermitida(Scripts.SQL_CONTROL_LICENSE))
            {
                queriesPendentes.Add(Scripts.SQL_CONTROL_LICENSE);
            }

            return queriesPendentes;
        }

        /// <summary>
        /// Confirma a integridade das tabelas <code>monitor_processamentos</code>, 
        /// <code>monitor_grupo_processamentos</code> e <code>monitor_tarefas</code>.
        /// </summary>
        private static void IntegridadeMonitorProcessamentosTarefas()
        {
            string[] tabelas = {"monitor_processamentos", "monitor_grupo_processamentos", "monitor_tarefas"};
            bool integro;

            try
            {
                foreach (string tabela in tabelas)
                {
                    // Tried in order, stopping at the first true: health check, plain repair, then
                    // EXTENDED USE_FRM repair. A table failing all three does not stop startup;
                    // only exceptions do.
                    integro = DBHelper.TabelaSaudavel(tabela) ||
                              DBHelper.RepararTabela(tabela, "") ||
                              DBHelper.RepararTabela(tabela, " EXTENDED USE_FRM");
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Executa as queries pendentes no db1.
        /// </summary>
        /// <param name="queriesPendentes">Lista com as queries que devem ser executadas.</param>
        private static void ExecutarQueriesPendentes(List<string> queriesPendentes)
        {
            try
            {
                // A null list is a no-op; an empty one still opens a connection. Queries share one
                // db1 connection in list order, with no transaction, so a failure leaves earlier
                // ones applied and later ones unrun.
                if (queriesPendentes != null)
                {
                    using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        foreach (string query in queriesPendentes)
                        {
                            DBHelper.ExecutaInstrucaoSQL(query, conexao);
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Verifica se possui registro na tabela help_gman no db2
        /// </summary>
        /// <returns>Retorna <code>true</code> se há registro. Do contrário, retorna <code>false</code>.</returns>
        private static bool PossuiRegistroHelpGmanMySql()
        {
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.repositorio))
                {
                    // A missing repository table reads as "no row" instead of a query error.
                    if (!DBHelper.TabelaExistente("help_gman", conexao))
                    {
                        return false;
                    }

                    return VerificaRegistroHelpGman(conexao);
                }
            }
            catch
            {
                throw;
            }
        }


        /// <summary>
        /// Verifica se possui registro na tabela help_gman no db1
        /// </summary>
        /// <returns>Retorna <code>true</code> se há registro. Do contrário, retorna <code>false</code>.</returns>
        private static bool PossuiRegistroHelpGman()
        {
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    return VerificaRegistroHelpGman(conexao);
                }
            }
            catch
            {
                throw;
            }
        }

        private static bool VerificaRegistroHelpGman(IDbConnection conexao)
        {
            using (var qConfig = DBHelper.RecuperaReader(@"select 1 from help_gman
                where customer_id = '" + DBHelper.RecuperaCnpj() + "'",
                conexao))
            {
                // True when at least one row matches the current CNPJ; only the first row is read.
                return qConfig.Read();
            }
        }

        /// <summary>
        /// Executa a query do script.
        /// </summary>
        /// <param name="script">Script com informações de Id, executado e instrução SQL.</param>
        private static void ExecutarScript(Script script)
        {
            ExecutarScript(script.Id, script.Sql);
        }

        /// <summary>
        /// Executa a query a partir do código do script.
        /// </summary>
        /// <param name="id">Id do script que será executado.</param>
        /// <param name="query">Instrução SQL da execução.</param>
        private static void ExecutarScript(int id, string query)
        {
            // Every attempted script ends up recorded in migration. Errors from the script itself
            // are never rethrown, so one failure does not stop the next script.
            try
            {
                if (!ScriptExecutado(id))
                {
                    // Case-insensitive: any query mentioning "mysql." runs on db2, e.g. "select
                    // ... from MySQL.user". All others use ExecutaQuery's default connection.
                    if (query.ToLower().IndexOf("mysql.") >= 0)
                    {
                        using (var conexao = DBHelper.ConexaoBD(BancoConexao.repositorio))
                        {
                            InserirScriptNaTabelaMigration(id, BaseModel.ExecutaQuery(query, conexao));
                        }
                    }
                    else
                    {
                        InserirScriptNaTabelaMigration(id, BaseModel.ExecutaQuery(query));
                    }
                }
            }
            catch (Exception ex)
            {
                // Messages meaning the change is already in place (duplicate, already exists, or
                // MySQL's "check that column/key exists" on a drop) count as executed with no
                // message. Other errors are stored with executado = 0 and retried on the next
                // start.
                bool bancoJaPossuiAmeaca = ex.Message.ToLower().IndexOf("duplicate") >= 0 ||
                    ex.Message.ToLower().IndexOf("check that column/key exists") >= 0 ||
                    (ex.Message.ToLower().IndexOf("already exists") >= 0);

                // An exception while recording here escapes ExecutarScript and stops the remaining
                // scripts.
                InserirScriptNaTabelaMigration(id, bancoJaPossuiAmeaca, bancoJaPossuiAmeaca ? "" : ex.Message);
            }
        }

        /// <summary>
        /// Insere o registro do script executado na tabela de migração.
        /// </summary>
        /// <param name="id">Id do script executado.</param>
        /// <param name="executado">Indica se o script foi executado.</param>
        /// <param name="msg">Mensagem de erro da execução.</param>
        private static void InserirScriptNaTabelaMigration(int id, bool executado, string msg)
        {
            try
            {                
                // Single quotes in msg become double quotes so the text fits in the SQL literal,
                // e.g. Table 'x' becomes Table "x". REPLACE overwrites an earlier attempt's row
                // when id is a key.
                DBHelper.ExecutaInstrucaoSQL("replace into migration (id, versao, executado, msg) values" +
                    $" ({id}, '{Util.VersaoAtualMideZo(false)}', {(executado ? 1 : 0)}, '{msg.Replace("'", "\"")}')");
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Insere o registro do script executado na tabela de migração.
        /// </summary>
        /// <param name="id">Id do script executado.</param>
        /// <param name="executado">Indica se o script foi executado.</param>
        private static void InserirScriptNaTabelaMigration(int id, bool executado)
        {
            try
            {
                InserirScriptNaTabelaMigration(id, executado, "");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Verifica se o script informado já foi executado.
        /// </summary>
        /// <param name="id">Id do script que será verificado na tabela de migração.</param>
        /// <returns>True: quando o script já está no banco e foi executado, do contrário, retorna False.</returns>
        private static bool ScriptExecutado(int id)
        {
            try
            {
                string query = string.Format("select executado from migration where id = {0}", id);

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var q = DBHelper.RecuperaReader(query, conexao))
                {
                    if (q.Read())
                    {
                        // No row, or any executado other than 1, means not executed.
                        return q.GetInt32(q.GetOrdinal("executado")) == 1;
                    }
                }

                return false;
            }
            catch
            {
                throw;
            }
        }


        


        #region Triggers
        /// <summary>
        /// Runs on every start of a server machine. Objects are recreated in this fixed order; the
        /// first exception stops the rest and the later background steps.
        /// </summary>
        public static void CriarTriggers()
          {

              using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
              {
                  DBHelper.ExecutaInstrucaoSQL("DROP TRIGGER IF EXISTS tg_es1p_insert", false, conexao);
                  DBHelper.ExecutaInstrucaoSQL("DROP TRIGGER IF EXISTS tg_es1p_delete", false, conexao);
                  DBHelper.ExecutaInstrucaoSQL("DROP TRIGGER if exists scanntech_tg_produto_insert", false, conexao);
              }


              MysqlTriggers.CriarTriggerEs1Insert();
              MysqlTriggers.CriarTriggerEs1pInsert();
              MysqlTriggers.CriarTriggerEs1Update();
              MysqlTriggers.CriarTriggerEs1pDelete();
              MysqlTriggers.CriarTriggerEs1pUpdate();
              MysqlTriggers.CriarTriggerEs1aUpdate();
              MysqlTriggers.CriarTriggerCgvDelete();
              MysqlTriggers.CriarTriggerCgvUpdate();
              MysqlTriggers.CriarTriggerCgvInsert();
              MysqlTriggers.CriarTriggerMfeAutorizadoraInsert();
              MysqlTriggers.CriarTriggetFn1Delete();
              MysqlTriggers.CriarTriggetFn2Delete();
              MysqlTriggers.CriarProceduresEcommerce();
              MysqlTriggers.CriarTriggerEs1bUpdate();
              MysqlTriggers.CriarTriggerEs1bInsert();
              MysqlTriggers.CriarTriggerStFamiliaInsert();
              MysqlTriggers.CriarTriggerStFamiliaUpdate();
              MysqlTriggers.CriarTriggerCg2Insert();
              MysqlTriggers.CriarTriggerCg2Update();
              MysqlTriggers.CriarTriggerCmdUpdate();
              MysqlTriggers.CriarProcedureLogReservaEstoque();
              MysqlTriggers.CriarTriggerReservaEstoquesInsert();
              MysqlTriggers.CriarTriggerReservaEstoquesUpdate();
              MysqlTriggers.CriarTriggerReservaEstoquesDelete();
              MysqlTriggers.CriarViewReservaEstoque();
              MysqlTriggers.CriarViewReservaEstoqueItem();

              if (MysqlTriggers.PermiteCriarTriggersNaEs1b())
              {
                  MysqlTriggers.CriarTriggerEs1bDelete();
                  MysqlTriggers.CriarProcedureEpromo();
              }

              // Dropped unconditionally before the permission check, so a database without that
              // permission ends up without these objects.
              MysqlTriggers.ApagarTriggersProceduresScudra();
              // CLIENTES QUE POSSIUEM INTEGRAÇÃO COM SCUDRA
              if (MysqlTriggers.PermiteCriarTriggersScudra())
              {
                  MysqlTriggers.CriarProcedureScudraComprador();
                  MysqlTriggers.CriarProcedureScudraFamilia();
                  MysqlTriggers.CriarProcedureScudraDepartamento();
                  MysqlTriggers.CriarProcedureScudraSecao();
                  MysqlTriggers.CriarProcedureScudraEmpresa();
                  MysqlTriggers.CriarProcedureScudraCondicaoPagamento();
                  MysqlTriggers.CriarProcedureScudraFornecedor();
                  MysqlTriggers.CriarProcedureScudraInserirAtualizarProduto();
                  MysqlTriggers.CriarProcedureScudraInativarProduto();
                  MysqlTriggers.CriarProcedureScudraPedidoCompra();
                  MysqlTriggers.CriarProcedureScudraCadastroCamposSubsidio();
                  MysqlTriggers.CriarProcedureScudraContatoFornecedor();
                  MysqlTriggers.CriarProcedureScudraSubsidio();
                  MysqlTriggers.CriarProcedureScudraStatusProduto();
                  MysqlTriggers.CriarTriggerCg9Insert();
                  MysqlTriggers.CriarTriggerCg9Update();
                  MysqlTriggers.CriarTriggerStDepartamentoInsert();
                  MysqlTriggers.CriarTriggerStDepartamentoUpdate();
                  MysqlTriggers.CriarTriggerStSecaoInsert();
                  MysqlTriggers.CriarTriggerStSecaoUpdate();
                  MysqlTriggers.CriarTriggerEmpresaInsert();
                  MysqlTriggers.CriarTriggerEmpresaUpdate();
                  MysqlTriggers.CriarTriggerFn4Insert();
                  MysqlTriggers.CriarTriggerFn4Update();
                  MysqlTriggers.CriarTriggerEs1wUpdate();
                  MysqlTriggers.CriarTriggerEs1wInsert();
                  MysqlTriggers.CriarTriggerEs1aInsert();
                  MysqlTriggers.CriarTriggerCm11Update();
                  MysqlTriggers.CriarTriggerScudraCamposSubsidio();
                  MysqlTriggers.CriarTriggerCg2TelInsert();
                  MysqlTriggers.CriarTriggerCg2TelUpdate();
                  MysqlTriggers.CriarTriggerCm11Ac1Insert();
                  MysqlTriggers.CriarTriggerCm11Ac1Update();
                  MysqlTriggers.CriarTriggerStTipoTituloUpdate();
                  MysqlTriggers.CriarTriggerStTipoTituloInsert();
                  MysqlTriggers.CriarProcedureScudraFormaPagamento();
              }

              MysqlTriggers.CriarProcedureSiteMercadoProduto();

              // CLIENTES QUE POSSIUEM INTEGRAÇÃO COM SMARTMOB
              MysqlTriggers.ApagarTriggersProceduresSMARTMOB();

              // Recreated with no permission check after the unconditional drop above.
              MysqlTriggers.CriarProcedureSmartMobAtuaResVendaFinalizadoras();
              MysqlTriggers.CriarProcedureSmartMobAtuaResVendaProdutos(1);
              MysqlTriggers.CriarProcedureSmartMobAtuaResVendaProdutos(2);
              MysqlTriggers.CriarProcedureSmartMobExecutaRotinas();
              MysqlTriggers.CriarViewSmartMobUsuarios();
              MysqlTriggers.CriarProcedureNappExecutaRotinas();
              MysqlTriggers.CriarUserSMARTMOB_Napp("SmartMob", "<SMARTMOB_DB_PASSWORD>");
              MysqlTriggers.CriarUserSMARTMOB_Napp("Napp", "<NAPP_DB_PASSWORD>");
              // CLIENTES QUE POSSIUEM INTEGRAÇÃO COM WMS QUEBEC
              MysqlTriggers.CriarProcedureWmsQuebec();


              MysqlTriggers.CriarTriggerStFamiliaDelete();
              MysqlTriggers.CriarTriggerCg2Delete();
              MysqlTriggers.CriarTriggerCmaUpdate();
              MysqlTriggers.CriarTriggerLinhaProdutosInsert();
              MysqlTriggers.CriarTriggerLinhaProdutosUpdate();
              MysqlTriggers.CriarTriggerLinhaProdutosDelete();
              MysqlTriggers.CriarTriggerExpedicaoInsert();
              MysqlTriggers.CriarTriggerExpedicaoDelete();

              MysqlTriggers.CriarTriggerCmaInsert();

                MysqlTriggers.CriarTriggerCmdDelete();
                MysqlTriggers.CriarTriggerCmdInsert();



          }
        #endregion

  
        private static List<int> RetornaExecutados()
        {
            // Only executado = 1 counts; ids stored with a failure stay eligible in Executar.
            string sql = "select id from migration where executado = 1;";
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var q = DBHelper.RecuperaReader(sql, conexao))
            {
                List<int> retornoLista = new List<int>();

                while (q.Read())
                {
                    var script = q.GetInt32(q.GetOrdinal("id"));
                    retornoLista.Add(script);
                }

                return retornoLista;
            }
        }
    }
}
