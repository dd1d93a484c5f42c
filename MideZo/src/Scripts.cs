/*
 * Builds, in memory, an ordered list of numbered MySQL statements that create and change the
 * tables, procedures and rows the monitor works with. Constructing Scripts loads the DB
 * configuration, gives Collection an empty list, and lets Setup append each (id, sql) pair through
 * AddScript in the order written. It then asks MonitorConfig to update the app version. The static
 * SQL strings are built once at type initialization, while each text built inside Setup reads Ini,
 * the CNPJ and the store list when Setup runs. No method here executes the list;
 * CriaTabelaControleMonitor and CriarTabelaMigration separately run the statements for help_gman
 * and the migration table.
 */
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Reflection;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo
{
    /// <summary>
    /// Keeps the numbered list of database change scripts as (id, sql) entries in call order.
    /// Building an instance loads DB configuration, fills the list and updates the app version
    /// through MonitorConfig.
    /// </summary>
    public class Scripts
    {
        /// <summary>
        /// Not const, because it interpolates Ini.Engine. Static field initializers run once, when
        /// the type initializes, and are not rebuilt after the constructor calls
        /// DBHelper.CarregaConfiguracoes. id_tarefa has no AUTO_INCREMENT, so every insert must
        /// supply it.
        /// </summary>
        public static string SQL_CREATE_TABELA_TAREFAS = ""
            + "create table if not exists monitor_tarefas("
            + "  id_tarefa int(10) not null,"
            + "  periodicidade int(10) null default null,"
            + "  comando longtext not null,"
            + "  campos_retorno longtext not null,"
            + "  data_execucao datetime null default null,"
            + "  data_prox_execucao datetime null default null,"
            + "  executado smallint(1) not null default '0',"
            + "  condicao longtext null,"
            + "  erro_executacao longtext null,"
            + "  data_retorno datetime null default null,"
            + "  retornado smallint(1) not null default '0',"
            + "  erro_retorno longtext null,"
            + "  estrutura smallint(1) null default null,"
            + "  api_uri longtext null,"
            + "  operacao smallint(1) null default null,"
            + "  tipo_execucao smallint(1) null default null,"
            + "  msg_retorno longtext null,"
            + "  primary key (`id_tarefa`)"
            + "  )"
            + "  collate='latin1_swedish_ci'"
            + $"  engine={Ini.Engine};";

        /// <summary>
        /// Built once, at type initialization, like the other static strings. id_processamento has
        /// no AUTO_INCREMENT and defaults to 0. The ids used by later scripts (17, 18, 23 and so
        /// on) are therefore explicit values.
        /// </summary>
        public static string SQL_CREATE_TABELA_PROCESSAMENTOS = $" create table if not exists monitor_processamentos (" +
            "	            id_processamento int(10) not null default '0'," +
            "	            descricao varchar(50) null default null," +
            "	            prioridade smallint(1) null default null," +
            "	            periodicidade smallint(1) null default null," +
            "	            hora_prevista_execucao time null default null," +
            "	            data_proxima_execucao date null default null," +
            "	            data_hora_ultima_execucao datetime null default null," +
            "	            referencia_classe varchar(255) null default null," +
            $"	            primary key (id_processamento)" +
            "            )" +
            "            collate='latin1_swedish_ci'" +
            $"            engine={Ini.Engine};";

        /// <summary>
        /// The statement has no IF NOT EXISTS, so it succeeds only when help_gman is absent. It
        /// already defines every column that the SQL_HELPGMAN_* statements below add.
        /// </summary>
        public static string SQL_CREATE_TABELA_HELP_GMAN = $"CREATE TABLE help_gman (" +
            "	        id INT(10) NOT NULL AUTO_INCREMENT," +
            "	        token VARCHAR(255) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci'," +
            "	        server_key VARCHAR(255) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci'," +
            "	        active SMALLINT(1) NOT NULL DEFAULT '0'," +
            "	        running SMALLINT(1) NOT NULL DEFAULT '0'," +
            "	        server_name VARCHAR(50) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci'," +
            "	        permissions VARCHAR(50) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci'," +
            "	        enabled SMALLINT(1) NOT NULL DEFAULT '0'," +
            "	        customer_id VARCHAR(14) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci'," +
            "	        serverkey_type INT(5) NOT NULL DEFAULT '0'," +
            "	        service_environment VARCHAR(50) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci'," +
            "	        health_check_started_at DATETIME NULL DEFAULT NULL," +
            "	        health_check_enabled SMALLINT(1) NOT NULL DEFAULT '0'," +
            "	        version VARCHAR(50) NOT NULL DEFAULT '0' COLLATE 'latin1_swedish_ci'," +
            "	        PRIMARY KEY(id) USING BTREE)" +
            $"            COLLATE='latin1_swedish_ci'" +
            $"            ENGINE={Ini.Engine}";

        /// <summary>
        /// These are const because they are plain literals. On a help_gman built from
        /// SQL_CREATE_TABELA_HELP_GMAN, MySQL rejects each of them as a duplicate column.
        /// </summary>
        public const string SQL_HELPGMAN_CUSTOMER_ID = "alter table help_gman add column customer_id varchar(14) null";
        /// <summary>
        /// Setup sends this exact text as script 40, so editing the constant edits that script too.
        /// The not null default 0 fills each existing help_gman row with 0 when the column is
        /// added.
        /// </summary>
        public const string SQL_HELPGMAN_SERVERKEY_TYPE = "alter table help_gman add column serverkey_type int(5) not null default 0";
        /// <summary>
        /// Used as script 153. The empty-string default is what existing rows hold until script 154
        /// writes a value into the rows that match the current CNPJ.
        /// </summary>
        public const string SQL_HELPGMAN_SERVICE_ENVIRONMENT = "alter table help_gman add column service_environment varchar(50) not null default ''";
        /// <summary>
        /// The numeric default 0 on a VARCHAR column is stored as the text '0', the same default
        /// that SQL_CREATE_TABELA_HELP_GMAN gives its version column.
        /// </summary>
        public const string SQL_HELPGMAN_VERSION = "alter table help_gman add column version varchar(50) not null default 0";
        /// <summary>
        /// Unlike the NOT NULL columns above, this one allows NULL and defaults to it, so existing
        /// rows get NULL for the start time.
        /// </summary>
        public const string SQL_HELPGMAN_HEALTH_CHECK_STARTED_AT = "alter table help_gman add column health_check_started_at datetime default null";
        /// <summary>
        /// smallint(1) is the flag style used across these tables. The (1) is only a display width
        /// in MySQL and does not limit the stored value to one digit.
        /// </summary>
        public const string SQL_HELPGMAN_HEALTH_CHECK_ENABLED = "alter table help_gman add column health_check_enabled smallint(1) not null default 0";

        /// <summary>
        /// versao is VARCHAR(8) here. CriarTabelaMigration may widen it to 50. executado defaults
        /// to 1. msg is NOT NULL with no default, so every insert must supply it.
        /// </summary>
        public static string SQL_CREATE_TABELA_MIGRATION =
            $"CREATE TABLE migration (" +
                "	                id MEDIUMINT(9) NOT NULL," +
                "	                versao VARCHAR(8) NOT NULL DEFAULT ''," +
                "	                executado INT(11) NOT NULL DEFAULT '1'," +
                "                    msg longtext NOT NULL," +
                "	                PRIMARY KEY (id)" +
                "                )" +
                "                COMMENT='Tabela para controlar execução dos scripts do Linear Monitor'" +
                "                COLLATE='latin1_swedish_ci'" +
                $"                ENGINE={Ini.Engine}";

        /// <summary>
        /// Appends one entry in call order. Nothing here checks that the id is unique or larger
        /// than the previous one. The migration table created below has id as its primary key, so
        /// one id can be recorded there only once.
        /// </summary>
        public void AddScript(int id, string sql)
        {
            // Entries go to the end of Collection, so list order is Setup's call order. For the
            // first calls that is ids 1, 2, 3, 6, 15, 16, 20, with a gap wherever a number is
            // never passed.
            Collection.Add(new Script { Id = id, Sql = sql });
        }

        /// <summary>
        /// The setter is public. Whatever list is assigned here is the one AddScript appends to,
        /// and assigning null makes the next AddScript throw.
        /// </summary>
        public List<Script> Collection { get; set; }

        /// <summary>
        /// The order here matters. Configuration is loaded first, then the list is created, then it
        /// is filled. Setup reads Ini values, DBHelper.RecuperaCnpj() and Empresa.Todas() while it
        /// builds its strings, so they must see the loaded configuration. The version update runs
        /// only after every script text exists.
        /// </summary>
        public Scripts()
        {
            // The static SQL strings were already built before this line, because the type
            // initializer runs before the first instance constructor body. Only the texts built
            // later inside Setup, and the CNPJ and store list it asks for, come after this load.
            DBHelper.CarregaConfiguracoes();
            // Must be assigned before Setup, because AddScript appends to this list and would
            // throw on null.
            Collection = new List<Script>();

            // Builds every script text. If anything inside Setup throws, for example the store
            // lookup or the CNPJ lookup, the exception leaves the constructor, no instance is
            // returned and the version update below does not run.
            Setup();

            // Runs after Setup, so the version update happens only once every script text has been
            // built.
            var cfgMonitor = new MonitorConfig(-1);
            // The MonitorConfig instance is local and is discarded after this call, and nothing
            // from it is kept on Scripts. An exception here also leaves the constructor, even
            // though Collection is already full.
            cfgMonitor.AtualizarVersaoApp();
        }

        /// <summary>
        /// Prepares a value for a single-quoted MySQL literal. Backslashes are doubled because
        /// MySQL treats a backslash inside a string literal as an escape character. Single quotes
        /// are doubled so they cannot end the literal. Example: a'b\c becomes a''b\\c.
        /// </summary>
        private static string EscaparValor(string valor)
        {
            // A null input returns null. String interpolation writes null as nothing, so the
            // caller's quoted literal ends up with nothing between the quotes.
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// This appends to Collection and never clears it. Calling Setup a second time on the same
        /// instance leaves two copies of every entry in the list. Entries keep call order, which is
        /// not always ascending id order.
        /// </summary>
        public void Setup()
        {
            // Script 1 uses the static text, so its engine clause holds the Ini.Engine value read
            // at type initialization. IF NOT EXISTS lets the statement succeed again where
            // monitor_tarefas already exists.
            AddScript(1, SQL_CREATE_TABELA_TAREFAS);
            // Script 2 creates monitor_processamentos, the table that most later scripts alter or
            // update by id_processamento. Its prioridade column is dropped again by script 182.
            AddScript(2, SQL_CREATE_TABELA_PROCESSAMENTOS);

            // The three ADD clauses share one ALTER, so they apply together. If one fails, for
            // example because possui_erro already exists, none of the three columns is added and
            // script 3 fails as a whole.
            string sql = "alter table monitor_processamentos add possui_erro smallint(1) not null default 0, add msg text not null, add data_hora_erro datetime null";
            // Ids need not be consecutive. AddScript stores 3 and then 6 with nothing in between,
            // so gaps in the numbering are normal.
            AddScript(3, sql);

            // Later scripts (95, 229) update intervalo and depend on this column existing.
            sql = "alter table monitor_processamentos add intervalo int not null default 0;";
            AddScript(6, sql);

            // Existing processing rows get 1 from the default, so adding this column leaves every
            // row enabled. Script 229 later sets habilitado explicitly for process 66, and script
            // 266 restates the column with the same default.
            sql = "alter table monitor_processamentos add habilitado smallint(1) not null default 1;";
            AddScript(15, sql);

            // From here on the texts are built inside Setup, so their engine clause reads
            // Ini.Engine when Setup runs. Only a segment with {Ini.Engine} needs the $ prefix to
            // interpolate. On segments without braces the $ has no effect.
            sql = $"CREATE TABLE IF NOT EXISTS `scanntech_produto_logs` (" +
            	      "	                            `id` INT(10) NOT NULL AUTO_INCREMENT," +
                      "	                            `es1_cod` INT(10) NOT NULL," +
                      "	                            `es1_empresa` SMALLINT(3) NULL DEFAULT NULL," +
                      "	                            `scanntech_local` SMALLINT(1) NULL DEFAULT NULL," +
                      "	                            `data` TEXT NULL," +
                      "	                            `entidade_integracao` SMALLINT(1) NULL DEFAULT NULL," +
                      "	                            `operacao` SMALLINT(1) NULL DEFAULT NULL," +
                      "	                            `data_registro` DATETIME NULL DEFAULT NULL," +
                      "	                            `message_erro` TEXT NULL," +
                      "	                            `data_erro` DATETIME NULL DEFAULT NULL," +
                      "	                            `codigo_erro` VARCHAR(5) NULL DEFAULT NULL," +
                      "	                            PRIMARY KEY (`id`)" +
                      $"                            ) COLLATE='latin1_swedish_ci' ENGINE={Ini.Engine} AUTO_INCREMENT=0;";
            AddScript(16, sql);

            // There is no IF NOT EXISTS, so script 20 fails if the table is already there. In the
            // cupom default, the C# text \\'\\' becomes \'\' in SQL. Inside the quoted literal
            // each \' is an escaped quote, so the default value is the two-character text ''.
            sql = $"CREATE TABLE `scanntech_venda_logs` (`id` INT(11) NOT NULL AUTO_INCREMENT," +
                        "	                                 `cupom` VARCHAR(6) NOT NULL DEFAULT '\\'\\''," +
                        "	                                 `data` DATE NOT NULL," +
                        "	                                 `caixa` VARCHAR(3) NOT NULL DEFAULT '0'," +
                        "	                                 `loja` VARCHAR(3) NOT NULL DEFAULT '0'," +
                        "	                                 `cancelamento` SMALLINT(1) NOT NULL DEFAULT '0'," +
                        "	                                 `venda_transmitida` SMALLINT(1) NOT NULL DEFAULT '0'," +
                        "	                                `msg_erro_venda` TEXT NULL," +
                        "	                                `fechamento_promocao_transmitido` SMALLINT(1) NOT NULL DEFAULT '0'," +
                        "	                                `msg_erro_promocao` TEXT NULL," +
                        "	                                `fechamento_diario_transmitido` SMALLINT(1) NOT NULL DEFAULT '0'," +
                        "	                                `msg_erro_diario` TEXT NULL," +
                        "	                                PRIMARY KEY (`id`))" +
                        $"COLLATE='latin1_swedish_ci' ENGINE={Ini.Engine} AUTO_INCREMENT=0";
            AddScript(20, sql);

            // The unique index covers cupom, data, caixa, loja and cancelamento. A row with
            // cancelamento 0 and one with 1 can therefore coexist for the same cupom, data, caixa
            // and loja. Adding the index fails while rows already repeat the five-column
            // combination.
            sql = $"alter table `scanntech_venda_logs`" +
                        "	add unique index ` unique_keys` (`cupom`, `data`, `caixa`, `loja`, `cancelamento`);";
            AddScript(25, sql);

            // Existing rows get intervalo_erro 0 from the default. This column is separate from
            // the intervalo column that script 6 added.
            sql = $"alter table monitor_processamentos add intervalo_erro int(11) not null default 0";
            AddScript(29, sql);

            // CHANGE COLUMN repeats the name to keep it. It redefines the whole column, so any
            // attribute not restated in this text does not carry over from the old definition.
            sql = $"alter table monitor_processamentos change column descricao descricao varchar(100)";
            // Script 30 widens descricao to 100 characters. The descriptions written by scripts
            // 247 to 254 are longer than the original 50, so those updates rely on this change
            // running first.
            AddScript(30, sql);

            // Sharing the constant keeps script 35 identical to SQL_HELPGMAN_CUSTOMER_ID, so an
            // edit to the constant changes this script as well.
            sql = SQL_HELPGMAN_CUSTOMER_ID;
            AddScript(35, sql);

            // IF EXISTS makes the drop succeed when the trigger is absent, so script 36 can run on
            // a database that never had it.
            sql = $"DROP TRIGGER IF EXISTS scanntech_tg_produto_insert_or_delete_on_update";
            AddScript(36, sql);

            // Script 39 sets this column, so 38 must run first.
            sql = "alter table monitor_processamentos add continuo smallint(1) not null default 0;";
            AddScript(38, sql);
            // If neither process 17 nor 18 exists, the update matches nothing and still succeeds.
            // Rows outside the list keep continuo 0 from script 38's default.
            sql = "update monitor_processamentos set continuo = 1 where id_processamento in (17,18)";
            AddScript(39, sql);

            // Script 40 reuses the constant. Scripts 282, 293 and 318 later restate serverkey_type
            // with CHANGE COLUMN, so the column's final definition comes from the last of those to
            // run.
            sql = SQL_HELPGMAN_SERVERKEY_TYPE;
            AddScript(40, sql);

            // As with the other trigger drops, IF EXISTS keeps script 41 from failing when the
            // trigger is not present.
            sql = $"DROP TRIGGER if exists tg_es1_update";
            AddScript(41, sql);

            // Existing rows get configuravel 0. Script 233 later sets it to 1 for processes 23,
            // 24, 25, 26, 45, 46 and 47, and script 268 restates the column with the same default.
            sql = "alter table monitor_processamentos add column configuravel smallint(1) not null default 0;";
            AddScript(49, sql);

            // The text is assembled with += in several steps. Each piece must end with the comma
            // or space that joins it to the next, or the column definitions run together into
            // invalid SQL.
            sql = "CREATE TABLE IF NOT EXISTS `xml_com_erro_na_transmissao` (";
            sql += " `id` INT(11) NOT NULL AUTO_INCREMENT,";
            sql += " `xml` VARCHAR(100) NOT NULL DEFAULT '',";
            sql += " `mensagem` LONGTEXT NOT NULL,";
            sql += " `codigo_do_erro` INT(11) NOT NULL DEFAULT '0',";
            sql += " `quantidade_de_transmissoes` INT(11) NOT NULL DEFAULT '1',";
            // Needs script 200's executa_em_paralelo column to exist first.
            sql += " `data_da_ultima_transmissao` DATETIME NULL DEFAULT NULL,";
            // Ini.Engine is joined here with + instead of interpolation, and the resulting text is
            // the same. There is no COLLATE clause, so the table takes the database's default
            // collation.
            sql += " PRIMARY KEY (`id`)) ENGINE=" + Ini.Engine + ";";
            AddScript(52, sql);

            // Scripts 60 to 65 each drop one stored procedure. IF EXISTS lets each succeed when
            // its procedure is already gone.
            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_produto`;";
            AddScript(60, sql);

            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_produto_codigobarra`;";
            AddScript(61, sql);

            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_produto_preco`;";
            AddScript(62, sql);

            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_implantacao`;";
            AddScript(63, sql);

            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_manutencao`;";
            AddScript(64, sql);

            sql = $"DROP PROCEDURE IF EXISTS `scanntech_sp_produto_insert_or_delete_on_update`;";
            AddScript(65, sql);

            // Scripts 66 to 69 drop triggers in the same way. The trailing semicolon inside the
            // text is part of the statement string.
            sql = $"DROP TRIGGER IF EXISTS `scanntech_tg_codigobarra_delete`;";
            AddScript(66, sql);

            sql = $"DROP TRIGGER IF EXISTS `scanntech_tg_codigobarra_insert`;";
            AddScript(67, sql);

            sql = $"DROP TRIGGER IF EXISTS `scanntech_tg_codigobarra_update`;";
            AddScript(68, sql);

            sql = $"DROP TRIGGER IF EXISTS `tg_es1p_update`;";
            AddScript(69, sql);

            // Removes the row for process 19. If that row is already gone, the delete affects no
            // rows and does not fail.
            sql = $"DELETE FROM monitor_processamentos WHERE id_processamento = 19";
            AddScript(70, sql);

            // Scripts 73 to 78 drop six triggers, three each for insert, update and delete. Some
            // texts end with a semicolon and some do not, but each holds a single statement either
            // way.
            sql = $"DROP TRIGGER IF EXISTS tg_st_departamento_insert;";
            AddScript(73, sql);

            sql = $"DROP TRIGGER IF EXISTS tg_st_departamento_update";
            AddScript(74, sql);

            sql = $"DROP TRIGGER IF EXISTS tg_st_departamento_delete";
            AddScript(75, sql);

            sql = $"DROP TRIGGER IF EXISTS tg_st_secao_insert";
            AddScript(76, sql);

            sql = $"DROP TRIGGER IF EXISTS tg_st_secao_update";
            AddScript(77, sql);

            sql = $"DROP TRIGGER IF EXISTS tg_st_secao_delete";
            AddScript(78, sql);

            // monitor_update has an AUTO_INCREMENT id, so script 81's insert needs no id. Scripts
            // 79, 80, 81 and 134 follow one order: create, clear, fill, and later drop.
            sql = $"create table if not exists monitor_update (id int auto_increment primary key, url_atualizacao varchar(255)) engine = {Ini.Engine}";
            AddScript(79, sql);

            // Clears the table so that script 81 leaves exactly one row. Script 134 later drops
            // the table.
            sql = $"delete from monitor_update";
            AddScript(80, sql);

            // The id comes from AUTO_INCREMENT. The delete in script 80 does not reset the
            // counter, so on a table that already had rows the new id can be larger than 1.
            sql = $"insert into monitor_update (url_atualizacao) values ('http://updates.example/arquivos/monitor/')";
            AddScript(81, sql);

            sql = $"alter table monitor_processamentos add column execucao_imediata smallint(1) not null default 0";
            AddScript(82, sql);

            // The ALTER fails if monitor_migration no longer exists in the versao table.
            sql = $"alter table versao drop column monitor_migration";
            AddScript(83, sql);

            // id defaults to 1 and has no AUTO_INCREMENT. A first insert without an id therefore
            // gets 1, and a second one collides on the primary key.
            sql = $"create table if not exists monitor_grupo_processamentos(id int not null default 1 primary key, descricao varchar(255)) engine = {Ini.Engine}";
            AddScript(84, sql);

            // Adds grupo_processamento_id with default 0. Script 235 drops it again, so the column
            // exists only between scripts 86 and 235.
            sql = $"alter table monitor_processamentos add column grupo_processamento_id int not null default 0";
            AddScript(86, sql);

            // Existing rows get running 0. Script 270 restates the same NOT NULL DEFAULT '0'
            // definition.
            sql = "alter table monitor_processamentos add column running smallint(1) not null default 0";
            AddScript(94, sql);

            // Depends on intervalo from script 6. Processes 43 and 44 get 14400, and script 229
            // later sets 3600 for process 66.
            sql = "update monitor_processamentos set intervalo = 14400 where id_processamento in (43, 44)";
            AddScript(95, sql);

            sql = "alter table monitor_processamentos add column possui_dependencia_dorvatro smallint(1) not null default 0;";
            // Script 108 sets both columns added by 106 and 107, so it must follow them. Rows with
            // id_processamento from 48 to 54 inclusive get versao_minima_dorvatro 180900.
            AddScript(106, sql);

            // The column is nullable with a NULL default. Rows outside the range that script 108
            // updates keep NULL here, and their flag from script 106 stays at 0.
            sql = "alter table monitor_processamentos add column versao_minima_dorvatro int null default null";
            AddScript(107, sql);

            sql = "update monitor_processamentos set versao_minima_dorvatro = 180900, possui_dependencia_dorvatro = 1 where id_processamento between 48 and 54";
            AddScript(108, sql);

            // A link table with its own AUTO_INCREMENT id. Its definition does not stop the same
            // pair of ids from being stored twice. Script 255 later empties it with TRUNCATE.
            sql = $"create table relacao_grupo_processamento_monitor_processamento (id int auto_increment primary key, id_processamento int not null default 0, id_grupo_processamento int not null default 0)";
            AddScript(114, sql);

            // There is no IF NOT EXISTS, so script 118 fails if the table exists. The stored
            // procedure of script 119 inserts into this table, so the table must exist before the
            // procedure is called.
            sql = $"CREATE TABLE `promocao_app_sgweb` (" +
                            "	                            `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                            `operacao` INT(11) NOT NULL DEFAULT '0'," +
                            "	                            `promocao_codigo` INT(11) NOT NULL DEFAULT '0'," +
                            "	                            `promocao_empresa` INT(11) NOT NULL DEFAULT '0'," +
                            "	                            `json` LONGTEXT NULL," +
                            "	                            `data_hora_integracao` DATETIME NULL DEFAULT NULL," +
                            "	                            `entidade` VARCHAR(100) NOT NULL DEFAULT ''," +
                            "	                            `possui_erro` INT(11) NOT NULL DEFAULT '0'," +
                            "	                            `mensagem_erro` LONGTEXT NULL," +
                            "	                            `data_hora_erro` DATETIME NULL DEFAULT NULL," +
                            "	                            `http_codigo_retorno` INT(11) NOT NULL DEFAULT '200'," +
                            "	                            `verbo_http_erro` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                            `uri_erro` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                            PRIMARY KEY (`id`)" +
                            "                            )" +
                            "                            COLLATE='latin1_swedish_ci'" +
                            $"                            ENGINE={Ini.Engine};";
            AddScript(118, sql);

            // If no rows match, group_concat returns NULL, concat then returns NULL, and @json<>''
            // is not true. In that case a row is written only when operacao_ = 2, and json is
            // NULL. tipoPromocao is 1 when b.tipo = 1001 and 2 otherwise. A barcode is marked
            // principal when it equals the product's own es1_codbarra.
            sql = "CREATE PROCEDURE `proc_promocao_app_linear`(" +
                    "	                    IN `es1_num_` INT," +
                    "	                    IN `es1_empresa_` INT," +
                    "                        IN `operacao_` INT" +
                    "                    )" +
                    "                    LANGUAGE SQL" +
                    "                    NOT DETERMINISTIC" +
                    "                    CONTAINS SQL" +
                    "                    SQL SECURITY DEFINER" +
                    "                    COMMENT ''" +
                    "                    BEGIN " +
                    "                        SET @json=(select concat(" +
                    "	\t\t\t                    '{'," +
                    "	\t\t\t\t                    '\"cnpjEmpresa\":',	concat('\"',a.emp_cgc,'\",'), " +
                    "	\t\t\t\t                    '\"dataInicio\":', concat('\"',b.es1_dtini,'\",')," +
                    "	\t\t\t\t                    '\"dataTermino\":', concat('\"', b.es1_dtfim, '\",')," +
                    "	\t\t\t\t                    '\"precoVenda\":', concat(c.es1_prvarejo, ','), " +
                    "                                    '\"codigoFamiliaErp\":', concat(d.es1_familia, ','), " +
                    "                                    '\"codigoSemelhanteErp\":', concat(d.es1_semelhante, ','), " +
                    "	\t\t\t\t                    '\"precoPromocao\":', concat(b.es1_valor, ',')," +
                    "	\t\t\t\t                    '\"unidadeVenda\":', concat('\"',c.es1_um,'\",')," +
                    "	\t\t\t\t                    '\"tipoPromocao\":', concat(if(b.tipo = 1001,1,2),','), " +
                    "	\t\t\t\t                    '\"numero\":', concat(b.es1_num,',')," +
                    "	\t\t\t\t                    '\"produto\":{'," +
                    "		\t\t\t\t\t                    '\"descricaoCompleta\":', concat('\"',d.es1_desc,'\",'), " +
                    "		\t\t\t\t\t                    '\"descricaoVenda\":', concat('\"',d.es1_desc, '\",')," +
                    "		\t\t\t\t\t                    '\"codigoReferenciaERP\":', concat('\"', c.es1_cod, '\",'), " +
                    "		\t\t\t\t\t                    '\"codigo_barras\":['," +
                    "				\t\t\t\t\t                    group_concat('{'," +
                    "				    		\t\t\t\t\t                    '\"numero\":', concat('\"',e.es1_codbarra,'\",')," +
                    "				    		\t\t\t\t\t                    '\"principal\":', concat(if(e.es1_codbarra = d.es1_codbarra, 'true', 'false'),','), " +
                    "				    		\t\t\t\t\t                    '\"numeroGlobal\":', if(e.gtin=1,'true','false')," +
                    "				    	\t\t\t\t\t                    '}')," +
                    "			\t\t\t\t\t                    ']}'," +
                    "		\t\t\t                    '}') as json" +
                    "		\t\t\t                    from empresa a" +
                    "		\t\t\t                    inner join es1b b on b.es1_empresa = a.emp_codigo" +
                    "		\t\t\t                    inner join es1 c on b.es1_cod = c.es1_cod and b.es1_empresa = c.es1_empresa and c.es1_ativo = 1" +
                    "		\t\t\t                    inner join es1p d on d.es1_cod = c.es1_cod and d.es1_cod" +
                    "		\t\t\t                    inner join es1a e on e.es1_cod = c.es1_cod and e.es1a_ativo = 1" +
                    "		\t\t\t                    where a.emp_codigo=es1_empresa_ and b.es1_num = es1_num_);" +
                    $"	                    if (@json<>'' or operacao_ = 2) then" +
                    "		                    insert into promocao_app_sgweb (operacao, promocao_codigo, promocao_empresa, json, data_hora_integracao, entidade) values (operacao_, es1_num_, es1_empresa_, @json, now(), 'PROMOCAO_APP');" +
                    $"	                    end if;" +
                    "                    end";
            // The statement has no DROP beforehand, so creation succeeds only when the procedure
            // does not already exist.
            AddScript(119, sql);

            // The insert inside script 119's procedure names only operacao, promocao_codigo,
            // promocao_empresa, json, data_hora_integracao and entidade. Once this column exists,
            // every row the procedure writes gets liberado_para_integracao 0 from the default.
            sql = "alter table promocao_app_sgweb add column liberado_para_integracao  smallint(1) not null default 0";
            AddScript(122, sql);

            // There is no IF NOT EXISTS, so script 123 fails where this log table already exists.
            // entidade is an INT here, while the entidade column of script 118's table is a
            // VARCHAR.
            sql = $"CREATE TABLE `scudra_logs` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `operacao` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `entidade_codigo` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `entidade_empresa` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `json` LONGTEXT NULL," +
                            "	                        `data_hora_integracao` DATETIME NULL DEFAULT NULL," +
                            "	                        `entidade` INT NOT NULL DEFAULT '0'," +
                            "	                        `possui_erro` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `mensagem_erro` LONGTEXT NULL," +
                            "	                        `data_hora_erro` DATETIME NULL DEFAULT NULL," +
                            "	                        `http_codigo_retorno` INT(11) NOT NULL DEFAULT '200'," +
                            "	                        `verbo_http_erro` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                        `uri_erro` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                        PRIMARY KEY (`id`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(123, sql);

            // id defaults to 0 and has no AUTO_INCREMENT, so script 125 and the later inserts
            // supply each id themselves.
            sql = $"CREATE TABLE `scudra_entidades` (" +
                            "	                        `id` INT(11) NOT NULL DEFAULT 0,	                        " +
                            "	                        `descricao` VARCHAR(100) NOT NULL DEFAULT ''," +
                            "                            `end_point` VARCHAR(100) NOT NULL DEFAULT ''," +
                            "	                        PRIMARY KEY (`id`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(124, sql);

            // Ids 1 to 11 are given explicitly. Later inserts continue at 12 with explicit ids.
            sql = $"insert into scudra_entidades(id, descricao, end_point) "
                                + "values "
                                + "(1, 'Produto', 'items'), "
                                + "(2, 'Comprador', 'buyers'), "
                                + "(3, 'Família', 'families'), "
                                + "(4, 'Departamento', 'departments'), "
                                + "(5, 'Seção', 'sections'), "
                                + "(6, 'Empresa', 'stores'), "
                                + "(7, 'Condição de Pagamento', 'formsofpayment'), "
                                + "(8, 'Fornecedor', 'suppliers'), "
                                + "(9, 'Venda', 'tickets'), "
                                + "(10, 'Estoque Diário', 'dailyinventories'), "
                                + "(11, 'Pedido de Compra', 'orders')";
            // This is a single multi-row insert. If any of the eleven ids already exists, the
            // whole statement fails and none of the rows is added.
            AddScript(125, sql);

            // The table's id has no AUTO_INCREMENT and defaults to 0, so this row gets id 0. A
            // second insert without an id would collide on the primary key.
            sql = $"INSERT INTO scudra_entidades (descricao, end_point) VALUES ('Venda','tickets')";
            AddScript(130, sql);

            // The $ segments without braces are plain text, and only the ENGINE segment
            // interpolates. Every column but id is nullable, so a row can be inserted with just
            // its generated id.
            sql = "CREATE TABLE `wslinear_tokens` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `valor` LONGTEXT NULL," +
                            "	                        `expira_em` INT(11) NULL DEFAULT NULL," +
                            "	                        `data_hora_geracao` DATETIME NULL DEFAULT NULL," +
                        $"                            PRIMARY KEY(`id`))" +
                        $"                        COLLATE = 'latin1_swedish_ci'" +
                        $"                        ENGINE = {Ini.Engine};";
            AddScript(132, sql);

            // login and senha default to empty strings, so a row inserted without them stores ''
            // rather than NULL.
            sql = "CREATE TABLE `wslinear_usuarios` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `login` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                        `senha` VARCHAR(255) NOT NULL DEFAULT ''," +
                            "	                        PRIMARY KEY (`id`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(133, sql);

            // IF EXISTS lets script 134 succeed whether or not scripts 79 to 81 ever ran on this
            // database.
            sql = "DROP TABLE if exists monitor_update";
            AddScript(134, sql);

            // The index idx_data is not unique, so several rows can share a data_das_vendas.
            // Script 142's table instead has a unique key on its date.
            sql = "CREATE TABLE `vendas_enviadas_scudra` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `data_das_vendas` DATE NULL DEFAULT NULL," +
                            "	                        `enviado_com_sucesso` INT(1) NOT NULL DEFAULT '0'," +
                        $"                            `mensagem_erro` longtext," +
                            "	                        PRIMARY KEY (`id`)," +
                            "	                        INDEX `idx_data` (`data_das_vendas`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(135, sql);

            // The unique index covers all three order columns, so each such combination can be
            // stored only once. idx_id covers the local order id together with its company.
            sql = "CREATE TABLE `scudra_pedido_de_compra` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `id_pedido_scudra` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `id_pedido_dorvatro` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        `id_empresa_pedido_dorvatro` INT(1) NOT NULL DEFAULT '0'," +
                            "	                        PRIMARY KEY (`id`)," +
                            "	                        INDEX `idx_id` (`id_pedido_dorvatro`, `id_empresa_pedido_dorvatro`)," +
                            "                            UNIQUE INDEX `idx_unique` (`id_pedido_scudra`, `id_empresa_pedido_dorvatro`, `id_pedido_dorvatro`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(136, sql);

            // habilitado defaults to 0, so a configuration row inserted without it starts
            // disabled. Scripts 151, 152, 181, 190 to 192, 223 to 225 and 364 add more columns to
            // this table.
            sql = "CREATE TABLE `wslinear_configuracoes` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `habilitado` INT(1) NOT NULL DEFAULT '0'," +
                            "	                        `base_url` VARCHAR(255) NOT NULL DEFAULT ''," +
                        $"                            `porta_liberada_no_firewall` INT(1) NOT NULL DEFAULT '0'," +
                            "	                        PRIMARY KEY (`id`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(137, sql);

            // The request date and time are kept as separate DATE and TIME columns. idx_entidade
            // indexes entidade_id together with entidade_empresa.
            sql = $"create table scudra_logs_http (" +
                $"                            id int auto_increment primary key, " +
                $"                            url longtext, " +
                $"                            json longtext, " +
                $"                            entidade int not null default 0, " +
                $"                            entidade_id int not null default 0, " +
                $"                            entidade_empresa int not null default 0, " +
                $"                            verbo_http varchar(50) not null default '', " +
                $"                            codigo_retorno int not null default 200, " +
                $"                            mensagem_retorno longtext, " +
                $"                            possui_erro int(1) not null default 0, " +
                $"                            data_requisicao date null default null, " +
                $"                            hora_requisicao time null default null, " +
                $"                            index idx_entidade (entidade_id, entidade_empresa)) engine = {Ini.Engine}";
            AddScript(138, sql);

            // Existing tasks in monitor_tarefas, created by script 1, get intervalo_em_minutos 0
            // from the default.
            sql = "ALTER TABLE monitor_tarefas ADD COLUMN intervalo_em_minutos INT NOT NULL DEFAULT 0";
            AddScript(140, sql);

            // SQL_CONTROL_LICENSE is a static string, so script 141 carries the repository
            // database name read at type initialization, not a value Setup reads itself.
            sql = SQL_CONTROL_LICENSE;
            AddScript(141, sql);

            // The unique key is data_envio alone, so there is at most one row per date, whatever
            // codigo_empresa holds.
            sql = "CREATE TABLE `estoques_enviados_scudra` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `data_envio` DATE NULL DEFAULT NULL," +
                            "                            `ultimo_codigo_enviado` INT(10) NOT NULL DEFAULT 0," +
                            "                            `codigo_empresa` INT(1) NOT NULL DEFAULT 0," +
                            "	                        `enviado_com_sucesso` INT(1) NOT NULL DEFAULT '0'," +
                           $"                            `retorno_servidor` longtext," +
                            "	                        PRIMARY KEY (`id`)," +
                            "	                        UNIQUE INDEX `idx_unique` (`data_envio`))" +
                            "                        COLLATE='latin1_swedish_ci'" +
                            $"                        ENGINE={Ini.Engine};";
            AddScript(142, sql);

            // The column layout matches script 138's log table, with promocao_codigo and
            // promocao_empresa in place of the entity columns and the index on those two.
            sql = $"create table promocao_app_sgweb_logs (" +
                $"                            id int auto_increment primary key, " +
                $"                            url longtext, " +
                $"                            json longtext, " +
                $"                            promocao_codigo int not null default 0, " +
                $"                            promocao_empresa int not null default 0, " +
                $"                            verbo_http varchar(50) not null default '', " +
                $"                            codigo_retorno int not null default 200, " +
                $"                            mensagem_retorno longtext, " +
                $"                            possui_erro int(1) not null default 0, " +
                $"                            data_requisicao date null default null, " +
                $"                            hora_requisicao time null default null, " +
                $"                            index idx_entidade (promocao_codigo, promocao_empresa)) engine = {Ini.Engine}";
            AddScript(143, sql);

            // There is no ENGINE or COLLATE clause, so the table takes the server's default engine
            // and the database's default collation. The same holds for the other tables created
            // without those clauses.
            sql = $"create table clientes_epromo(" +
                $"                            id int(11) auto_increment,\r\n" +
$"	                        cpf varchar(11) not null,\r\n" +
$"                        	data_referencia datetime not null,\r\n" +
$"	                        primary key(id),\r\n" +
$"                            index idx_clientes_epromo(cpf));";
            // cpf is varchar(11). The index on cpf is not unique, so one cpf can have many rows.
            AddScript(144, sql);

            // err_modificado_em is nullable with no default, so existing rows get NULL.
            sql = $"alter table erros_humanizados add column err_modificado_em datetime";
            AddScript(147, sql);

            // Existing rows get err_ativo 0, so after script 148 every row starts inactive until
            // something writes 1. Script 280 later restates this column as smallint(1).
            sql = $"alter table erros_humanizados add column err_ativo int(1) not null default 0";
            AddScript(148, sql);

            // Existing configuration rows get possui_erro 0. Script 152 adds the matching message
            // column, which allows NULL.
            sql = $"ALTER TABLE wslinear_configuracoes ADD COLUMN possui_erro INT(1) not null DEFAULT 0;";
            AddScript(151, sql);

            sql = $"ALTER TABLE wslinear_configuracoes ADD COLUMN mensagem_erro LONGTEXT;";
            AddScript(152, sql);

            // Script 153 reuses the constant, and it comes before script 154, which writes
            // service_environment.
            sql = SQL_HELPGMAN_SERVICE_ENVIRONMENT;
            AddScript(153, sql);

            // This runs on every Setup call. The enum value is cast to int, turned into its
            // decimal text and then encrypted, and the result is stored as text. Because script
            // 154 is built at runtime, its SQL depends on the current CriptografiaHelper output
            // and on the CNPJ returned by DBHelper.
            string crypted = CriptografiaHelper.Criptografar(((int)TpServiceEnvironment.Production).ToString());
            // Both values go through EscaparValor before being placed between quotes. Only rows
            // whose customer_id equals the current CNPJ are changed.
            sql = $"update help_gman set service_environment = '{EscaparValor(crypted)}' where customer_id = '{EscaparValor(DBHelper.RecuperaCnpj())}'";

            // Rows with a different customer_id, or a NULL one, keep their value, because NULL
            // never equals the quoted literal. If DBHelper.RecuperaCnpj() returns null, the
            // literal is '' and only rows whose customer_id is the empty string match.
            AddScript(154, sql);

            // The unique index on es1b_id keeps one row per value, so inserting the same es1b_id
            // twice fails on the second insert.
            sql = $"CREATE TABLE `promocoes_epromo` (" +
                            "	                        `id` INT(11) NOT NULL AUTO_INCREMENT," +
                            "	                        `es1b_id` INT(11) NOT NULL DEFAULT '0'," +
                            "	                        PRIMARY KEY(`id`)," +
                            "	                        UNIQUE INDEX `idx_es1b` (`es1b_id`))" +
                            "                        COMMENT = 'Armazena as promoções que foram integradas no e-promo'" +
                            $"                        ENGINE = {Ini.Engine}";
            AddScript(155, sql);

            // There is no ENGINE or COLLATE clause, so server and database defaults apply. The
            // \r\n sequences are only whitespace to MySQL. id_integracao is unique, so there is at
            // most one row per integration id.
            sql = $"CREATE TABLE `anuncios` (\r\n" +
              $"                  `id` int(11) NOT NULL AUTO_INCREMENT,  \r\n" +
              $"                  `titulo` varchar(255) NOT NULL,  \r\n" +
              $"                  `descricao` longtext,  \r\n" +
              $"                  `data_inicio` datetime DEFAULT NULL,  \r\n" +
              $"                  `data_fim` datetime DEFAULT NULL,  \r\n" +
              $"                  `hash_arquivo` varchar(255) NOT NULL,  \r\n" +
              $"                  `id_integracao` int(11) NOT NULL,  \r\n" +
              $"                  `data_integracao` datetime not null,                \r\n" +
              $"                  `ativo` int(1) not null default 1,                 \r\n" +
              $"                  PRIMARY KEY (`id`),                \r\n" +
              $"                  unique index `idx_integracaoaviso` (`id_integracao`)\r\n" +
              $"                ) ";

            AddScript(156, sql);

            // anuncio_id is unique, so each announcement has at most one file row. The file
            // content is kept in the longblob column.
            sql = $"CREATE TABLE `anuncio_arquivo` (\r\n" +
$"                  `id` int(11) not null AUTO_INCREMENT,\r\n" +
$"                  `anuncio_id` int(11) NOT NULL,\r\n" +
$"                  `arquivo` longblob NOT NULL,\r\n" +
$"                  PRIMARY KEY (`id`),\r\n" +
$"                  unique index  idx_anuncio_arquivo (`anuncio_id`)\r\n" +
$"                ) ";
            AddScript(157, sql);

            // The unique index on (anuncio_id, cnpj) lets one announcement link to many CNPJs and
            // one CNPJ link to many announcements, but each pair only once.
            sql = $"CREATE TABLE `anuncios_empresas` (\r\n" +
$"                  `id` int(11) not null AUTO_INCREMENT,\r\n" +
$"                  `anuncio_id` int(11) NOT NULL,\r\n" +
$"                  `cnpj` varchar(20) NOT NULL DEFAULT '' ,\r\n" +
$"                  PRIMARY KEY (`id`),\r\n" +
$"                  unique index  idx_anuncios_empresas (`anuncio_id`, `cnpj`)\r\n" +
$"                ) ";
            AddScript(158, sql);

            // The index on id_integracao is not unique, unlike the one in script 156, so several
            // rows can share an integration id.
            sql = $"create table base_conhecimento (\r\n" +
$"                    id int(11) not null AUTO_INCREMENT,\r\n" +
$"                    id_integracao int(11) not null,\r\n" +
$"                    data_modificacao datetime not null,\r\n" +
$"                    descricao longtext,\r\n" +
$"                    titulo varchar(255) not null,\r\n" +
$"                    url varchar(255) not null,\r\n" +
$"                    menu_id int(11) not null,\r\n" +
$"                    solucao_id int(11) not null,\r\n" +
$"                    primary key (id),\r\n" +
$"                    index idx_base_conhecimento (id_integracao)\r\n" +
$"                ) ";
            AddScript(161, sql);

            // A one-line definition: the key is declared inline on id and the ENGINE value is
            // interpolated at the end.
            sql = $"CREATE TABLE arquivos_painel_wslinear(id INT PRIMARY KEY AUTO_INCREMENT, nome_arquivo VARCHAR(255) NOT NULL DEFAULT '', arquivo LONGBLOB, hash_arquivo longtext) ENGINE = {Ini.Engine}";
            AddScript(164, sql);

            // Existing rows get ativo 0, so they start inactive once this runs.
            sql = $"ALTER TABLE base_conhecimento ADD COLUMN `ativo` int(1) not null default 0;";
            AddScript(165, sql);

            // Existing rows get id_integracao 0.
            sql = $"ALTER TABLE erros_humanizados ADD COLUMN  id_integracao int(11) not null default 0;";
            AddScript(166, sql);

            // Renaming descricao to corpo must come before script 170, which places ativo AFTER
            // corpo.
            sql = $"ALTER TABLE anuncios CHANGE COLUMN descricao corpo LONGTEXT;";
            AddScript(167, sql);

            // cabecalho is added at the end of the table, and script 169 then moves it to follow
            // titulo.
            sql = $"ALTER TABLE anuncios ADD COLUMN cabecalho LONGTEXT;";
            AddScript(168, sql);

            // cabecalho must exist, so script 168 has to run first.
            sql = $"ALTER TABLE anuncios MODIFY cabecalho LONGTEXT AFTER titulo;";
            AddScript(169, sql);

            // MODIFY restates the whole column, so type, NOT NULL and default must all be written.
            // This also changes ativo's default from 1, as set in script 156, to 0 for rows
            // inserted later, and places the column after corpo.
            sql = $"ALTER TABLE anuncios MODIFY ativo INT(1) NOT NULL DEFAULT 0 AFTER corpo;";
            AddScript(170, sql);

            // Scripts 171 to 173 add the same nullable hash_integridade column to three tables,
            // and existing rows get NULL.
            sql = $"ALTER TABLE anuncios ADD COLUMN hash_integridade LONGTEXT;";
            AddScript(171, sql);

            sql = $"ALTER TABLE anuncios_empresas ADD COLUMN hash_integridade LONGTEXT;";
            AddScript(172, sql);

            sql = $"ALTER TABLE base_conhecimento ADD COLUMN hash_integridade LONGTEXT;";
            AddScript(173, sql);

            // Existing tasks get habilitado 1, so adding the column leaves them enabled.
            sql = $"ALTER TABLE monitor_tarefas ADD COLUMN habilitado int(1) not null default 1;";
            AddScript(174, sql);

            // Existing rows take the literal default written here. New rows inserted without the
            // column get the same fixed value, not the time of insertion.
            sql = $"ALTER TABLE monitor_tarefas ADD COLUMN data_hora_ultima_atualizacao datetime null default '2019-10-30 00:00:00';";
            AddScript(175, sql);

            // The unique key on (codigo_produto, codigo_empresa) lists each product once per
            // company.
            sql = $"create table produtos_nao_enviados_scudra (id int not null auto_increment primary key, codigo_produto int not null default 0, codigo_empresa int(1) not null default 0, unique index idx_prod (codigo_produto, codigo_empresa)) engine = {Ini.Engine}";
            AddScript(176, sql);

            // IF NOT EXISTS lets script 177 pass on an existing table.
            sql = $"create table if not exists switches (\r\n" +
                $"                            id int(11) not null AUTO_INCREMENT,\r\n" +
                $"                            nome varchar(255) not null,\r\n" +
                $"                            habilitado smallint(1) not null default 0,\r\n" +
                $"                            primary key (id),\r\n" +
                $"                            index idx_switch_nome (nome))";
            AddScript(177, sql);

            // The index on nome is not unique, so running this insert again adds a second row
            // named painelavisos.
            sql = $"insert into switches (nome, habilitado) values ('painelavisos', 0);";
            AddScript(178, sql);

            // Existing rows get versao 1 from the default. Scripts 180, 183, 185 and 186 write
            // versao and need this column.
            sql = $"alter table scudra_entidades add column versao int(1) not null default 1";
            AddScript(179, sql);

            // Ids 12, 13 and 14 continue the explicit numbering of script 125. They carry versao
            // 2, while the rows from script 125 keep versao 1 from script 179's default.
            sql = $"insert into scudra_entidades (id, descricao, end_point, versao) values " +
                $"(12, 'Cad. de Campos do Subsídio', 'agreements/fields',2), " +
                $"(13, 'Campos de Subsídio do Ped. Compra', 'subsidy',2), " +
                $"(14, 'Contatos do Fornecedor', 'suppliers/contacts',2)";
            AddScript(180, sql);

            // The column is nullable with a NULL default, so existing configuration rows have no
            // ping time until one is written.
            sql = $"alter table wslinear_configuracoes add column data_hora_ultimo_ping datetime null default null";
            AddScript(181, sql);

            // Drops prioridade, which SQL_CREATE_TABELA_PROCESSAMENTOS created. The ALTER fails if
            // the column is already gone.
            sql = $"alter table monitor_processamentos drop column prioridade;";
            AddScript(182, sql);

            // Changes entity 7's end point and moves it to versao 2. It needs the versao column
            // from script 179.
            sql = $"update scudra_entidades set end_point = 'paymentconditions', versao = 2 where id = 7";
            AddScript(183, sql);

            sql = $"alter table monitor_processamentos drop column local_processamento;";
            AddScript(184, sql);

            // Entity 15 uses versao 2. Entity 16 in script 186 uses versao 1 and takes the
            // 'formsofpayment' end point that entity 7 had before script 183.
            sql = $"insert into scudra_entidades (id, descricao, end_point, versao) values (15, 'Status Produtos', 'items/status',2)";
            AddScript(185, sql);

            sql = $"insert into scudra_entidades (id, descricao, end_point, versao) values (16, 'Forma de Pagamento', 'formsofpayment', 1)";
            AddScript(186, sql);

            // The text is built from three segments joined with +=. IF NOT EXISTS makes script 189
            // harmless where the log table already exists. The index on data_hora covers lookups
            // by time.
            sql = $"create table if not exists wslinear_log( id int(10) not null auto_increment, agent varchar(250) not null default '', url varchar(250) not null default '',";
            sql += $"body longtext, data_hora datetime, headers longtext, token longtext, tipo varchar(15) not null default '', metodo varchar(15) not null default '',";
            sql += $"primary key(id), index idx_data_hora(data_hora)) engine = {Ini.Engine} comment = 'armazenamento logservidorws'";
            AddScript(189, sql);

            // log_servidor_habilitado defaults to 0, so server logging stays off on existing
            // configuration rows. Script 191 adds the day count, also with default 0.
            sql = $"alter table wslinear_configuracoes add column log_servidor_habilitado int(1) not null default 0";
            AddScript(190, sql);

            sql = $"alter table wslinear_configuracoes add column log_servidor_dias int(2) not null default 0";
            AddScript(191, sql);

            // REPLACE first deletes any local row that clashes on the primary key, then inserts
            // the copy. SELECT * copies columns by position, so the local help_gman and the one in
            // Ini.NomeBancoRepositorio must have the same column count and order. The CNPJ is
            // escaped like in script 154.
            sql = $"replace into help_gman select * from {Ini.NomeBancoRepositorio}.help_gman where customer_id = '{EscaparValor(DBHelper.RecuperaCnpj())}'";
            AddScript(193, sql);

            sql = $"delete from monitor_processamentos where id_processamento in (63,64,65)";
            AddScript(197, sql);

            sql = $"delete from monitor_processamentos where id_processamento = 68";
            AddScript(198, sql);

            // TRUNCATE removes every row and causes an implicit commit in MySQL, so it cannot be
            // rolled back.
            sql = $"truncate integracao_logs";
            AddScript(199, sql);

            // Existing rows get executa_em_paralelo 1 from this default. Scripts 201 and 234 then
            // set 0 for the processes they name.
            sql = $"alter table monitor_processamentos add column executa_em_paralelo smallint(1) not null default 1;";
            AddScript(200, sql);

            sql = $"create table if not exists wslinear_log( id int(10) not null auto_increment, agent varchar(250) not null default '', url varchar(250) not null default '',";
            sql += $"body longtext, data_hora datetime, headers longtext, token longtext, tipo varchar(15) not null default '', metodo varchar(15) not null default '',";
            sql += $"primary key(id), index idx_data_hora(data_hora)) engine = {Ini.Engine} comment = 'armazenamento logservidorws'";
            AddScript(189, sql);

            sql = $"alter table wslinear_configuracoes add column log_servidor_habilitado int(1) not null default 0";
            AddScript(190, sql);

            sql = $"alter table wslinear_configuracoes add column log_servidor_dias int(2) not null default 0";
            AddScript(191, sql);

            // Existing configuration rows get quant_conexoes_simultaneas 0.
            sql = $"alter table wslinear_configuracoes add column quant_conexoes_simultaneas int(10) not null default 0";
            AddScript(192, sql);

            // Needs the column from script 200. The listed processes end with executa_em_paralelo
            // 0, and all others keep the default 1.
            sql = "UPDATE monitor_processamentos SET executa_em_paralelo = 0 WHERE id_processamento IN (23,24,25,25,45,46,47,56,57)";
            AddScript(201, sql);

            // There is no ENGINE clause, so the server's default engine applies. The unique index
            // on (es1_cod, es1_empresa) allows one row per product and company, while MySQL still
            // lets several rows hold NULL in those nullable columns.
            sql = $"create table integracao_sitemercado_produtointegracao(" +
                     $"id int(11) not null auto_increment, " +
                     $"es1_cod int, es1_empresa int," +
                     "                            " +
                     $"possui_erro int(11) not null default '0',\r\n" +
                     "                     mensagem_erro longtext null,\r\n" +
                     "                     data_hora_erro datetime null default null,\r\n" +
                     "                     http_codigo_retorno int(11) not null default 0,\r\n" +
                     "                     verbo_http_erro varchar(255) not null default '',\r\n" +
                     "                     uri_erro varchar(255) not null default '',\r\n" +
                     "                     primary key (id), \r\n" +
                     $"                     unique index es1_cod_es1_empresa (es1_cod, es1_empresa)   \r\n                     )";
            AddScript(202, sql);

            // id_integracao is a unique key, so there is one row per integration id.
            // hash_integridade is part of this definition from the start.
            sql = $"CREATE TABLE `planos_de_fundo` (\r\n" +
$"                      `id` int(11) NOT NULL AUTO_INCREMENT,\r\n" +
$"                      `ativo` int(1) NOT NULL DEFAULT '0',\r\n" +
$"                      `data_inicio` datetime DEFAULT NULL,\r\n" +
$"                      `data_fim` datetime DEFAULT NULL,\r\n" +
$"                      `hash_arquivo` varchar(255) NOT NULL,\r\n" +
$"                      `id_integracao` int(11) NOT NULL,\r\n" +
$"                      `data_integracao` datetime NOT NULL,\r\n" +
$"                      `hash_integridade` longtext,\r\n" +
$"                      PRIMARY KEY (`id`),\r\n" +
$"                      UNIQUE KEY `idx_integracaoplanofundo` (`id_integracao`)\r\n" +
$"                    )  ENGINE={Ini.Engine} ";
            AddScript(204, sql);

            // plano_fundo_id is unique, so each background has at most one file row.
            sql = $"CREATE TABLE `plano_de_fundo_arquivo` (\r\n" +
$"                       `id` int(11) NOT NULL AUTO_INCREMENT,\r\n" +
$"                       `plano_fundo_id` int(11) NOT NULL,\r\n" +
$"                       `arquivo` longblob NOT NULL,\r\n" +
$"                       PRIMARY KEY (`id`),\r\n" +
$"                       UNIQUE KEY `idx_plano_fundo_arquivo` (`plano_fundo_id`)\r\n" +
$"                     ) ENGINE={Ini.Engine} ";
            AddScript(205, sql);

            // Existing rows get codigo_solucao 0.
            sql = $"alter table planos_de_fundo add column codigo_solucao int(11) not null default 0;";
            AddScript(207, sql);

            // This changes a table in the repository database, not the current one. Adding the
            // primary key fails if id_branch holds duplicates or nulls.
            sql = $"alter table {Ini.NomeBancoRepositorio}.control_sallesman add primary key(id_branch)";
            AddScript(213, sql);

            // The column is declared as ID and the key names id. MySQL column names are not
            // case-sensitive, so both refer to the same column.
            sql = $"CREATE TABLE if not exists wslinear_configuracoes_lojas (";
            sql += $"ID int(11) NOT NULL AUTO_INCREMENT, ";
            sql += $"loja INT(3) NOT NULL DEFAULT 0, ";
            sql += $"RX LONGTEXT NOT NULL, ";
            sql += $"PRIMARY KEY(id)) engine={Ini.Engine}";
            AddScript(222, sql);

            // The LONGTEXT NOT NULL column has no default. Scripts 237 and 238 later make
            // PASTACONT and PASTAPEND nullable with DEFAULT NULL.
            sql = $"alter table wslinear_configuracoes add PASTACONT LONGTEXT not null;";
            AddScript(223, sql);

            sql = $"alter table wslinear_configuracoes add PASTAPEND LONGTEXT not null;";
            AddScript(224, sql);

            // Existing rows get PROCESSARCONTPEND 1.
            sql = $"alter table wslinear_configuracoes add PROCESSARCONTPEND INT(1) not null default 1;";
            AddScript(225, sql);

            // The index on loja is not unique, so several rows per store remain allowed.
            sql = $"CREATE INDEX idx_ws01 on wslinear_configuracoes_lojas(loja)";
            AddScript(226, sql);

            // The reset is needed because sql still holds the text of script 226. Without it the
            // INSERTs would be appended to that text.
            sql = "";
            // The store list is read each time Setup runs. Script 228 therefore depends on the
            // stores present when the list is built, not when the script runs.
            List<Empresa> empresas = Empresa.Todas();
            // For each store, three += calls append one complete INSERT into parametro. IndexOf
            // looks the item up again on every pass, so the store's position in the list decides
            // controle, not its Codigo. With stores 1 and 3, the text holds two INSERTs: empresa 1
            // with controle 0, then empresa 3 with controle 1, each ending in ;\n.
            foreach (Empresa item in empresas)
            {
                // The INSERT names all twelve columns, so it does not depend on parametro's column
                // order.
                sql += $"INSERT INTO `parametro`";
                sql += $" (`pr_chave`, `empresa`, `pr_tipo`, `pr_desc`, `pr_valor`, `pr_data`, `controle`, `pr_dtultalt`, `grupo`, `subgrupo`, `pr_valor_old`, `validar_valor_parametro`)";
                sql += $" VALUES";
                // controle is 0 for the first store in the list and 1 for every other store. For
                // example, stores with Codigo 1, 2 and 5 produce three INSERTs with controle 0, 1
                // and 1.
                sql += $" ('MONITOR_FECHAMENTO_DIARIO', {item.Codigo}, 'N', 'Executa fechamento diario pelo LinearMonitor. 0-Não, 1-Sim; Default 0-Não', '0', '2020-05-05', {(empresas.IndexOf(item) != 0 ? 1 : 0)}, NULL, 0, 0, NULL, 0);\n";
            }
            // This one script holds one INSERT per store, each ending in ";\n". With no stores,
            // sql stays empty and id 228 carries no statement.
            AddScript(228, sql);

            // Enables process 66 with periodicidade 0 and intervalo 3600 in one statement. It
            // needs habilitado from script 15 and intervalo from script 6.
            sql = "UPDATE monitor_processamentos SET habilitado = 1, periodicidade = 0, intervalo = 3600 WHERE id_processamento = 66";
            AddScript(229, sql);

            // Removes process 76. If the row is missing, the delete affects nothing.
            sql = $"delete from monitor_processamentos where id_processamento = 76";
            AddScript(230, sql);

            // Four += segments build one CREATE TABLE, and each ends with a comma so the column
            // list continues. The unique index on cupom, data, caixa, loja and cancelamento keeps
            // one log row per sale and cancellation state.
            sql = $"create table if not exists epromo_logs (id INT AUTO_INCREMENT PRIMARY KEY, loja smallint(3) not null default 1, caixa varchar(3) not null default '000', cupom varchar(6) not null default '000000',";
            sql += $"data date, cancelamento smallint(1) not null default 0,  url VARCHAR(255) NOT NULL DEFAULT '', json longtext, entidade VARCHAR(100) NOT NULL DEFAULT '',";
            sql += $"verbo_http varchar(15) NOT NULL DEFAULT '', codigo_retorno int(5) not null default 0, mensagem_erro longtext, possui_erro smallint(1) not null default 0,";
            sql += $"data_requisicao date, hora_requisicao varchar(8) not null default '', unique index  unique_keys (cupom, data, caixa, loja, cancelamento)) engine ={Ini.Engine}";
            AddScript(231, sql);

            // A composite index led by cancelamento, so filters on cancelamento alone or with the
            // next columns can use it.
            sql = $"ALTER TABLE scanntech_venda_logs ADD INDEX idx_logfin (cancelamento, venda_transmitida, fechamento_diario_transmitido)";
            AddScript(232, sql);

            // Depends on the configuravel column added by script 49.
            sql = $"update monitor_processamentos set configuravel = 1 where id_processamento in (23, 24, 25, 26, 45, 46, 47)";
            AddScript(233, sql);

            // Process 26 is not in script 201's list, so this sets it on its own.
            sql = $"UPDATE monitor_processamentos SET executa_em_paralelo = 0 WHERE id_processamento = 26";
            AddScript(234, sql);

            // Drops the column that script 86 added.
            sql = $"ALTER TABLE monitor_processamentos DROP COLUMN grupo_processamento_id";
            AddScript(235, sql);

            // Same layout as script 231's table, except that mensagem_retorno takes the place of
            // mensagem_erro.
            sql = $"create table if not exists mercafacil_logs_venda (id INT AUTO_INCREMENT PRIMARY KEY, loja smallint(3) not null default 1, caixa varchar(3) not null default '000', cupom varchar(6) not null default '000000',";
            sql += $"data date, cancelamento smallint(1) not null default 0,  url VARCHAR(255) NOT NULL DEFAULT '', json longtext, entidade VARCHAR(100) NOT NULL DEFAULT '',";
            sql += $"verbo_http varchar(15) NOT NULL DEFAULT '', codigo_retorno int(5) not null default 0, mensagem_retorno longtext, possui_erro smallint(1) not null default 0,";
            sql += $"data_requisicao date, hora_requisicao varchar(8) not null default '', unique index  unique_keys (cupom, data, caixa, loja, cancelamento)) engine ={Ini.Engine}";
            AddScript(236, sql);

            // CHANGE COLUMN keeps the name and makes the column nullable with DEFAULT NULL,
            // replacing the NOT NULL definition from script 223. Script 238 does the same for
            // PASTAPEND.
            sql = $"ALTER TABLE wslinear_configuracoes CHANGE COLUMN PASTACONT PASTACONT LONGTEXT DEFAULT NULL";
            AddScript(237, sql);

            sql = $"ALTER TABLE wslinear_configuracoes CHANGE COLUMN PASTAPEND PASTAPEND LONGTEXT DEFAULT NULL";
            AddScript(238, sql);

            // Existing configuration rows get the default text. The column is varchar(4), and the
            // four-character default fits exactly.
            sql = $"alter table scanntech_config add column versao_api varchar(4) null default 'v2.0'";
            AddScript(239, sql);

            // Turns the continuo flag off for process 87 only.
            sql = $"UPDATE monitor_processamentos SET continuo = 0 WHERE id_processamento = 87";
            AddScript(240, sql);

            // Existing rows get the default version code. Script 242 adds the file size with
            // default 0.
            sql = $"ALTER TABLE versao_zenbezo ADD COLUMN codigo_versao VARCHAR(50) NOT NULL DEFAULT '1.0.0.0'";
            AddScript(241, sql);

            sql = $"ALTER TABLE versao_zenbezo ADD COLUMN arquivo_tamanho INT(10) NOT NULL DEFAULT 0";
            AddScript(242, sql);

            // The two directory-name columns default to empty strings, and maquina_concentrador
            // defaults to 0.
            sql = $"create table if not exists configuracoes_carga_centralizada(id int(10) not null auto_increment, " +
                $"leitor_retorno_cargas varchar(255) not null default '', distribuidor_cargas varchar(255) not null default '',\r\n" +
                $"maquina_concentrador smallint(1) not null default 0, primary key(id)) engine ={Ini.Engine}";
            AddScript(243, sql);

            // caminho_rx and caminho_tx allow up to 2000 characters each. id_monitor_parametro and
            // codigo default to 0.
            sql = $"create table if not exists diretorios_carga_centraliza(id int(10) not null auto_increment, id_monitor_parametro int(10) not null default 0, \r\n" +
                $"codigo int(10) not null default 0, caminho_rx varchar(2000) not null default '', caminho_tx varchar(2000) not null default '',\r\n" +
                $"primary key(id)) engine ={Ini.Engine}";
            AddScript(244, sql);

            // Existing rows get usa_cadastro_parceiros 0.
            sql = $"alter table login_sgweb add column usa_cadastro_parceiros int(1) not null default 0";
            AddScript(245, sql);

            // Needs the table from script 231. Existing log rows get reprocessamento 0.
            sql = $"alter table epromo_logs add column reprocessamento int(1) not null default 0";
            AddScript(246, sql);

            // Scripts 247 to 254 each rename one process by id. The longer texts exceed 50
            // characters, so they depend on script 30 having widened descricao.
            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação Produto Total' where id_processamento = 23";
            AddScript(247, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação Produto Parcial' where id_processamento = 24";
            AddScript(248, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Retorno Venda' where id_processamento = 25";
            AddScript(249, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Ecommerce - Importa DAV' where id_processamento = 26";
            AddScript(250, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação de Classificação Mercadológica' where id_processamento = 45";
            AddScript(251, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação Parcial de Clientes' where id_processamento = 46";
            AddScript(252, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação Total de Clientes' where id_processamento = 47";
            AddScript(253, sql);

            sql = $"update monitor_processamentos set descricao = 'Integração E-Commerce Linear [XML] - Exportação das Regras de Preço' where id_processamento = 86";
            AddScript(254, sql);

            // Removes every row; this also causes an implicit commit.
            sql = $"truncate relacao_grupo_processamento_monitor_processamento";
            AddScript(255, sql);

            // Existing rows get time_out 120. The column is nullable, so it can later be set to
            // NULL.
            sql = $"alter table scanntech_config add column time_out int null default 120";
            AddScript(257, sql);

            // The key (data, hora, cupom, caixa, filial) allows one row per movement. Inserting
            // the same combination again fails.
            sql = $"create table scanntech_movimentos(data date, hora time, cupom varchar(10), caixa varchar(3), filial int, acrescimo decimal(10, 3), desconto decimal(10, 3), total decimal(10, 3), movimento_json text, data_hora_registro datetime, ";
            // Every column of a MySQL primary key is made NOT NULL. Each movement row must
            // therefore supply data, hora, cupom, caixa and filial.
            sql += "primary key(data, hora, cupom, caixa, filial))";
            AddScript(258, sql);

            // There is no ENGINE clause here either, so the server default applies. The decimals
            // keep three places, so 12.5 is stored as 12.500.
            sql = $"create table scanntech_fechamentos(data_fechamento date, filial INT, caixa VARCHAR(3), quantidade_cancelamentos int, quantidade_vendas int, total_cancelamento decimal(16, 3), total_liquido decimal(16, 3), fechamento_json text, data_hora_registro datetime, ";
            // The key allows one closing row per date, branch and cash register, and a second row
            // for the same three values fails.
            sql += "primary key(data_fechamento, filial, caixa))";
            AddScript(259, sql);

            // Existing rows get quantidade_vendas 3000. Script 261 adds the attempt count with
            // default 60, and script 262 adds a NOT NULL day limit with default 60.
            sql = $"alter table scanntech_config add quantidade_vendas int null default 3000";
            AddScript(260, sql);

            sql = $"alter table scanntech_config add quantidade_tentativas_vendas int null default 60";
            AddScript(261, sql);

            sql = $"alter table scanntech_config add limite_dias_envio int not null default 60";
            AddScript(262, sql);

            // The primary key (data, loja) allows one row per store per day.
            sql = $"create table if not exists wslinear_divergencia_dados(";
            sql += " data date not null,";
            sql += " hora time null default null,";
            sql += " loja int(15) not null default '0',";
            sql += " cadastro_produtos int(15) null default null,";
            sql += " rejeitadas int(15) null default null,";
            sql += " contingencias int(15) null default null,";
            sql += " pendentes int(15) null default null,";
            sql += " divergencias_analise int(15) null default null,";
            sql += " pend_ged int(15) null default null,";
            sql += " saltos_nfce int(15) null default null,";
            // The two processamento flags are NOT NULL with default 0, while the counters above
            // them are nullable.
            sql += " processamento68 smallint(1) not null default 0,";
            sql += " processamento70 smallint(1) not null default 0,";
            // The last segment closes the column list and adds the key and the interpolated
            // engine.
            sql += $" PRIMARY KEY (data, loja))  engine={Ini.Engine}";
            AddScript(263, sql);

            // Scripts 264 to 272 each restate a full column definition. Every attribute a column
            // should keep must be written in its statement.
            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN periodicidade periodicidade INT(5) NULL DEFAULT NULL ";
            // periodicidade becomes INT(5) and stays nullable with a NULL default.
            AddScript(264, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN possui_erro possui_erro SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(265, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN habilitado habilitado SMALLINT(1) NOT NULL DEFAULT '1' ";
            // Restates default 1, as in script 15, so new rows are still enabled by default.
            AddScript(266, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN continuo continuo SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(267, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN configuravel configuravel SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(268, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN execucao_imediata execucao_imediata SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(269, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN running running SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(270, sql);

            // A new default applies only to rows inserted later. Rows already present keep their
            // current value, including those filled by script 200's default of 1.
            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN executa_em_paralelo executa_em_paralelo SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(271, sql);

            sql = $"ALTER TABLE monitor_processamentos CHANGE COLUMN possui_dependencia_dorvatro possui_dependencia_dorvatro SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(272, sql);

            // Existing rows get versao as an empty string, not NULL, even though the column is
            // nullable.
            sql = $"alter table integracao add column versao varchar(50) null default ''";
            AddScript(273, sql);

            // Scripts 274 and 275 turn operacao and tipo_execucao in monitor_tarefas into nullable
            // int(1) columns whose default is 0 instead of NULL.
            sql = $"ALTER TABLE monitor_tarefas CHANGE COLUMN operacao operacao int(1) NULL DEFAULT '0' ";
            AddScript(274, sql);

            sql = $"ALTER TABLE monitor_tarefas CHANGE COLUMN tipo_execucao tipo_execucao int(1) NULL DEFAULT '0' ";
            AddScript(275, sql);

            // NOT NULL with no default. How existing NULLs are handled, converted or rejected,
            // depends on the server's SQL mode.
            sql = $"alter table scanntech_locais change column emp_codigo emp_codigo int(5) not null ";
            AddScript(276, sql);

            sql = $"alter table scanntech_locais change column codigo_local_scanntech codigo_local_scanntech int(5) not null ";
            AddScript(277, sql);

            // ativo on the background table becomes SMALLINT(1) with default 0.
            sql = $"alter table planos_de_fundo change column ativo ativo SMALLINT(1) NOT NULL DEFAULT '0' ";
            AddScript(278, sql);

            // loja is widened from smallint(3) to int(5) and keeps default 1.
            sql = $"alter table epromo_logs change column loja loja int(5) NOT NULL DEFAULT '1' ";
            AddScript(279, sql);

            sql = $"alter table erros_humanizados change column err_ativo err_ativo smallint(1) NOT NULL DEFAULT 0 ";
            AddScript(280, sql);

            // err_mysql is restated as NOT NULL with default 0. Existing NULLs are handled
            // according to the server's SQL mode.
            sql = $"alter table erros_humanizados change column err_mysql err_mysql smallint(1) NOT NULL DEFAULT 0 ";
            AddScript(281, sql);

            // Scripts 282 to 285 restate help_gman columns with the same types and defaults that
            // SQL_CREATE_TABELA_HELP_GMAN uses.
            sql = $"alter table help_gman change column serverkey_type serverkey_type int(5) NOT NULL DEFAULT 0 ";
            AddScript(282, sql);

            sql = $"alter table help_gman change column active active smallint(1) NOT NULL DEFAULT 0 ";
            AddScript(283, sql);

            sql = $"alter table help_gman change column running running smallint(1) NOT NULL DEFAULT 0 ";
            AddScript(284, sql);

            sql = $"alter table help_gman change column enabled enabled smallint(1) NOT NULL DEFAULT 0 ";
            AddScript(285, sql);

            // Everything happens in one ALTER. The new AUTO_INCREMENT column must be a key, and
            // MySQL rejects it unless the same statement also makes it the primary key.
            sql = $"ALTER TABLE `mercafacil_cupons_pendentes` ADD COLUMN `id` INT NOT NULL AUTO_INCREMENT FIRST, DROP PRIMARY KEY, ADD PRIMARY KEY (`id`), ADD UNIQUE INDEX `unique` (`data`, `cupom`, `caixa`, `loja`)";
            // The old key columns data, cupom, caixa and loja keep their uniqueness through the
            // unique index added in the same statement.
            AddScript(286, sql);

            // The same pattern for cancellations, with the unique index on coupon and loja.
            sql = $"ALTER TABLE `mercafacil_cancelamentos_pendentes` ADD COLUMN `id` INT NOT NULL AUTO_INCREMENT FIRST, DROP PRIMARY KEY, ADD PRIMARY KEY (`id`), ADD UNIQUE INDEX `coupon_loja` (`coupon`, `loja`)";
            AddScript(287, sql);

            sql = $"ALTER TABLE `crescevendas_cupons_pendentes` ADD COLUMN `id` INT NOT NULL AUTO_INCREMENT FIRST, DROP PRIMARY KEY, ADD PRIMARY KEY (`id`), ADD UNIQUE INDEX `unique` (`data`, `cupom`, `caixa`, `loja`)";
            AddScript(286, sql);

            sql = $"ALTER TABLE `crescevendas_cancelamentos_pendentes` ADD COLUMN `id` INT NOT NULL AUTO_INCREMENT FIRST, DROP PRIMARY KEY, ADD PRIMARY KEY (`id`), ADD UNIQUE INDEX `coupon_loja` (`coupon`, `loja`)";
            AddScript(287, sql);


            // AFTER only works if json_resposta already exists in this table.
            sql = $"ALTER TABLE `mercafacil_cupons_pendentes` ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT '0' AFTER `json_resposta`";
            // Places imediato right after json_resposta, with default 0. Script 289 does the same
            // for the other pending-coupons table.
            AddScript(288, sql);

            sql = $"ALTER TABLE `crescevendas_cupons_pendentes` ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT '0' AFTER `json_resposta`";
            AddScript(289, sql);

            // There is no AFTER here, so imediato goes at the end of the table.
            sql = $"ALTER TABLE `mercafacil_cancelamentos_pendentes` ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT '0'";
            AddScript(290, sql);

            sql = $"ALTER TABLE `crescevendas_cancelamentos_pendentes` ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT '0'";
            AddScript(291, sql);

            // Restates serverkey_type with default '0'. The quoted and unquoted 0 defaults give
            // the same integer.
            sql = $"ALTER TABLE help_gman CHANGE COLUMN serverkey_type serverkey_type INT(5) NOT NULL DEFAULT '0'";
            AddScript(293, sql);

            // health_check_enabled is restated as NOT NULL with default 0, as in
            // SQL_CREATE_TABELA_HELP_GMAN.
            sql = $"ALTER TABLE help_gman CHANGE COLUMN health_check_enabled health_check_enabled smallint(1) NOT NULL DEFAULT '0'";
            AddScript(294, sql);

            // MySQL allows only one primary key per table, so the existing key is dropped before
            // script 297 adds the new id column as the primary key.
            sql = $"ALTER TABLE crescevendas_cupons_pendentes DROP PRIMARY KEY";
            AddScript(295, sql);

            // Every existing row gets caixa ''. Two rows with the same loja, data and cupom will
            // therefore clash when script 299 adds the unique index.
            sql = $"ALTER TABLE `crescevendas_cupons_pendentes` ADD COLUMN `caixa` VARCHAR(3) NOT NULL DEFAULT ''";
            AddScript(296, sql);

            // With no FIRST or AFTER, the id column goes at the end of the table. Existing rows
            // get numbered as the column is added.
            sql = $"ALTER TABLE `crescevendas_cupons_pendentes` ADD id INT AUTO_INCREMENT PRIMARY KEY;";
            AddScript(297, sql);

            // Adding a unique index fails while existing rows hold duplicate caixa, loja, data and
            // cupom combinations.
            sql = $"ALTER TABLE crescevendas_cupons_pendentes ADD UNIQUE INDEX unique_cv_pendentes (caixa, loja, data, cupom)";
            AddScript(299, sql);

            // Scripts 300 to 303 apply the steps of 295 to 299 to the other pending-coupons table:
            // drop the key, add caixa, add the id key, then add the unique index.
            sql = $"ALTER TABLE mercafacil_cupons_pendentes DROP PRIMARY KEY";
            AddScript(300, sql);

            // Every existing row gets caixa '', so rows sharing loja, data and cupom clash in
            // script 303.
            sql = $"ALTER TABLE `mercafacil_cupons_pendentes` ADD COLUMN `caixa` VARCHAR(3) NOT NULL DEFAULT ''";
            AddScript(301, sql);

            // id goes at the end of the table and becomes the primary key in the same statement.
            sql = $"ALTER TABLE `mercafacil_cupons_pendentes` ADD id INT AUTO_INCREMENT PRIMARY KEY;";
            AddScript(302, sql);

            // Fails while existing rows hold duplicate caixa, loja, data and cupom combinations.
            sql = $"ALTER TABLE mercafacil_cupons_pendentes ADD UNIQUE INDEX unique_mf_pendentes (caixa, loja, data, cupom)";
            AddScript(303, sql);

            sql = "ALTER TABLE mercafacil_cupons_pendentes ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT 0";
            AddScript(304, sql);

            sql = "ALTER TABLE crescevendas_cupons_pendentes ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT 0";
            AddScript(305, sql);

            // Same pattern as scripts 295 to 297: drop the key, add the auto-increment id as the
            // new primary key, then add the unique index on the old key columns.
            sql = $"ALTER TABLE crescevendas_cancelamentos_pendentes DROP PRIMARY KEY";
            AddScript(306, sql);

            sql = $"ALTER TABLE `crescevendas_cancelamentos_pendentes` ADD id INT AUTO_INCREMENT PRIMARY KEY;";
            AddScript(307, sql);

            // The unique index on (loja, coupon) allows one pending cancellation per coupon and
            // store.
            sql = $"ALTER TABLE crescevendas_cancelamentos_pendentes ADD UNIQUE INDEX unique_cv_cancelamentos (loja, coupon)";
            AddScript(308, sql);

            sql = "ALTER TABLE crescevendas_cancelamentos_pendentes ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT 0";
            AddScript(309, sql);

            // Scripts 310 to 312 apply the same three steps to the other pending-cancellations
            // table.
            sql = $"ALTER TABLE mercafacil_cancelamentos_pendentes DROP PRIMARY KEY";
            AddScript(310, sql);

            sql = $"ALTER TABLE `mercafacil_cancelamentos_pendentes` ADD id INT AUTO_INCREMENT PRIMARY KEY;";
            AddScript(311, sql);

            sql = $"ALTER TABLE mercafacil_cancelamentos_pendentes ADD UNIQUE INDEX unique_mf_cancelamentos (loja, coupon)";
            AddScript(312, sql);

            sql = $"ALTER TABLE mercafacil_cancelamentos_pendentes ADD COLUMN `imediato` SMALLINT NOT NULL DEFAULT 0";
            AddScript(313, sql);

            // mes_salto is varchar(10), nullable with a NULL default.
            sql = $"alter table wslinear_fxinut add mes_salto varchar(10) null default null";
            AddScript(314, sql);

            // There is no ENGINE clause, so the server default engine applies. id has no
            // AUTO_INCREMENT.
            sql = $"CREATE TABLE `shipay_configuracoes` (`id` INT(11) NOT NULL, `timeot_refresh_minutos` INT(11) NOT NULL, PRIMARY KEY (`id`));";
            AddScript(315, sql);

            // The id is given because shipay_configuracoes.id has no AUTO_INCREMENT.
            sql = $"insert into shipay_configuracoes (id, timeot_refresh_minutos) values (1, 200)";
            // Stores one row with id 1 and timeot_refresh_minutos 200. Running it again fails on
            // the primary key.
            AddScript(316, sql);

            // The DROP fails if datahora no longer exists.
            sql = $"ALTER TABLE crescevendas_cancelamentos_pendentes DROP COLUMN datahora";
            AddScript(317, sql);

            sql = $"ALTER TABLE help_gman CHANGE COLUMN serverkey_type serverkey_type INT(5) NOT NULL DEFAULT '0'";
            AddScript(318, sql);

            // The schema is written explicitly here, so this changes help_gman in the mysql
            // database, not the current one.
            sql = $"ALTER TABLE mysql.help_gman CHANGE COLUMN serverkey_type serverkey_type INT(5) NOT NULL DEFAULT '0'";
            AddScript(319, sql);

            // empresa becomes INT(3) NOT NULL with default 999. New parametro rows inserted
            // without empresa get 999, while rows already present keep their value.
            sql = $"ALTER TABLE parametro CHANGE COLUMN empresa empresa INT(3) NOT NULL DEFAULT 999 ";
            AddScript(320, sql);

            // Built from one literal joined with +. ENGINE is appended last, so the text ends in
            // ENGINE= followed directly by Ini.Engine.
            sql = "CREATE TABLE importacaoccb (id INT(10) NOT NULL AUTO_INCREMENT,datahoralog DATETIME NULL DEFAULT NULL,localarquivo VARCHAR(100) NULL DEFAULT '' COLLATE 'latin1_swedish_ci',filial INT(5) NULL DEFAULT '0',erro MEDIUMTEXT NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',funcaoerro VARCHAR(100) NULL DEFAULT '' COLLATE 'latin1_swedish_ci',PRIMARY KEY (id) USING BTREE)COLLATE='latin1_swedish_ci' ENGINE=" + Ini.Engine;
            AddScript(321, sql);

            // Existing rows get estoque_habilitado 0.
            sql = "alter table scanntech_config add estoque_habilitado smallint(1) not null default 0";
            AddScript(322, sql);

            // AFTER needs the loja column to exist in scanntech_venda_logs.
            sql = "alter table scanntech_venda_logs add total_liquido decimal(16,3) not null default 0 after loja";
            AddScript(323, sql);

            // The primary key (es1_empresa, es1_alx) allows one row per pair of those values.
            sql = "create table scanntech_depositos (es1_empresa smallint(3) not null default 0, " +
                    "es1_alx smallint(3) not null default 0, descricao varchar(255) not null default '', " +
                    "primary key (es1_empresa, es1_alx)) comment='Integracao ScannTech Produtos e Estoques - Depositos' " +
                    "engine=" + Ini.Engine;
            AddScript(324, sql);

            // The primary key (es1_cod, es1_empresa) lists each product once per company. idx1
            // repeats the same two columns in the same order.
            sql = "create table scanntech_produtos (es1_cod int(10) not null default 0, " +
                    "es1_empresa smallint(3) not null default 0, es1_alx smallint(3) not null default 0, " +
                    "es1_desc varchar(50) not null default '', es1_codbarra varchar(14) not null default '', " +
                    "es1_pesavel smallint(1) not null default 0, es1_um varchar(2) not null default '', " +
                    "es1_qembv decimal(16,3) not null default 0, canalvenda smallint(1) not null default 0, " +
                    "primary key (es1_cod, es1_empresa), index idx1 (es1_cod, es1_empresa)) " +
                    "comment='Integracao ScannTech - Estoques' engine=" + Ini.Engine;
            AddScript(325, sql);

            // Both columns form the key, which makes data NOT NULL even though the text does not
            // say so, and allows one row per company and datetime.
            sql = "create table scanntech_estoques (es1_empresa smallint(3) not null default 0, " +
                    "data datetime, primary key (es1_empresa, data), index idx1 (es1_empresa, data)) " +
                    "comment='Integracao ScannTech - Estoques' engine=" + Ini.Engine;
            AddScript(326, sql);

            // Existing rows get es1_ativo 1.
            sql = "alter table scanntech_produtos add es1_ativo smallint(1) not null default 1";
            AddScript(327, sql);

            // This table has no key, so any number of identical (inicio, termino) rows can be
            // stored.
            sql = "create table if not exists scanntech_reenvio_vendas (inicio datetime, termino datetime) " +
                    "comment='Integracao ScannTech - Reenvio de Vendas' engine=" + Ini.Engine;
            AddScript(328, sql);

            // Existing rows get envioxml 0.
            sql = "alter table integracaomixfiscal add envioxml smallint(1) not null default 0";
            AddScript(329, sql);

            // The key is (es1_empresa, data), as in script 326, and data becomes NOT NULL as a key
            // column.
            sql = "create table mxf_envio_xml (es1_empresa smallint(3) not null default '0', data datetime, " +
                    "primary key (es1_empresa, data), index idx1 (es1_empresa, data)) " +
                    "comment='integracao mixfiscal - envio de xml nfe/nfce' engine=" + Ini.Engine;
            AddScript(330, sql);

            // chavenfe is the primary key, so each value is recorded once. Scripts 332 and 333
            // create two more tables with the same layout.
            sql = "create table mxf_envio_xml_nfe (chavenfe varchar(44) not null default '', " +
                    "dataenvio datetime, primary key (chavenfe), index idx1 (chavenfe)) " +
                    "comment = 'integracao mixfiscal - controle nfe enviados' engine=" + Ini.Engine;
            AddScript(331, sql);

            sql = "create table mxf_envio_xml_nfce (chavenfe varchar(44) not null default '', " +
                    "dataenvio datetime, primary key (chavenfe), index idx1 (chavenfe)) " +
                    "comment = 'integracao mixfiscal - controle nfce enviados' engine=" + Ini.Engine;
            AddScript(332, sql);

            sql = "create table mxf_envio_xml_nfe_terc (chavenfe varchar(44) not null default '', " +
                    "dataenvio datetime, primary key (chavenfe), index idx1 (chavenfe)) " +
                    "comment = 'integracao mixfiscal - controle nfe de terceiros enviados' engine=" + Ini.Engine;
            AddScript(333, sql);

            // jsonvenda is a nullable longtext, so existing rows get NULL.
            sql = "alter table scanntech_venda_logs add jsonvenda longtext";
            AddScript(334, sql);

            // Scripts 335 to 337 add three columns to es1_combustivel with empty or zero defaults.
            // adremicms keeps five decimal places.
            sql = "alter table es1_combustivel add umtrib varchar(2) not null default ''";
            AddScript(335, sql);

            sql = "alter table es1_combustivel add qtrib decimal(16,3) not null default 0";
            AddScript(336, sql);

            sql = "alter table es1_combustivel add adremicms decimal(16,5) not null default 0";
            AddScript(337, sql);

            // Scripts 338 and 339 add statusGed as int(1) with default 0 and idGED as
            // decimal(16,3) with default 0.
            sql = "alter table wslinear_fxinut add statusGed int(1) not null default 0";
            AddScript(338, sql);

            sql = "alter table wslinear_fxinut add idGED decimal(16,3) not null default 0";
            AddScript(339, sql);

            // There is no column list, so the four values must match urls_nfce's column count and
            // order.
            sql = "INSERT INTO `urls_nfce` VALUES ('SP', 1, 'https://www.nfce.fazenda.sp.gov.br/qrcode?', 'https://www.nfce.fazenda.sp.gov.br/NFCeConsultaPublica');";
            AddScript(340, sql);

            // Each insert gives four values in table order: state, environment number, QR code URL
            // and query URL. Script 356 names the same columns explicitly.
            sql = "INSERT INTO `urls_nfce` VALUES ('SP', 2, 'https://www.homologacao.nfce.fazenda.sp.gov.br/qrcode?', 'https://www.homologacao.nfce.fazenda.sp.gov.br/consulta');";
            AddScript(341, sql);

            sql = "INSERT INTO `urls_nfce` VALUES('RR', 1, 'https://www.sefaz.rr.gov.br/nfce/servlet/qrcode?', 'www.sefaz.rr.gov.br/nfce/consulta');";
            AddScript(342, sql);

            sql = "INSERT INTO `urls_nfce` VALUES ('RR', 2, 'http://200.174.88.103:8080/nfce/servlet/qrcode?', 'www.sefaz.rr.gov.br/nfce/consulta');";
            AddScript(343, sql);

            // The \r\n breaks are only whitespace to MySQL. The idx1 index over the promotion id
            // and empresa is not unique.
            sql = "create table if not exists promocao_formasPagto (id int not null auto_increment, ativo smallint(1) not null default 1,\r\n" +
                "            id_promocao_scanntech int(10) not null default 0, empresa int(3) not null default 1, CodigoTipoPagamento int(10) not null default 0,\r\n" +
                "            Descricao varchar(50) default '', CodigoMoeda varchar(20) default '', Bins varchar(15) default '',\r\n" +
                "            primary key(id), index idx1 (id_promocao_scanntech, empresa))\r\n" +
                $"            comment='Integracao ScannTech - Condição Desconto com Formas de Pagamento' engine={Ini.Engine}";
            AddScript(344, sql);

            // versao is VARCHAR(10). The solucao index is not unique, so several versions can be
            // stored for one solucao value.
            sql = "create table versaoatualizacao(id INT(10) NOT NULL AUTO_INCREMENT,\r\n" +
                "            solucao INT(5) NOT NULL DEFAULT '0', versao VARCHAR(10) NOT NULL DEFAULT '' COLLATE 'latin1_swedish_ci',\r\n" +
                "            arquivo LONGBLOB NULL DEFAULT NULL, PRIMARY KEY (id) USING BTREE,  INDEX solucao (solucao) USING BTREE)\r\n" +
                "            COLLATE='latin1_swedish_ci' engine =" + Ini.Engine;
            AddScript(345, sql);

            // Adds idx_ws16 over eight columns. CREATE INDEX fails if an index with that name
            // already exists.
            sql = $"CREATE INDEX idx_ws16 ON wslinear_processamento (dhProcessamento, horaProcessamento, loja, caixa, tipoproc, tipoexecucao, codrej, processamento_id)";
            AddScript(346, sql);

            // An index on fechamento_diario_transmitido alone, alongside script 232's three-column
            // index, which does not start with that column.
            sql = $"alter table scanntech_venda_logs add index idx_fechamento2(fechamento_diario_transmitido)";
            AddScript(347, sql);

            sql = "INSERT INTO `urls_nfce` VALUES ('PI', 1, 'https://www.sefaz.pi.gov.br/nfce/qrcode', 'https://www.sefaz.pi.gov.br/nfce/consulta');";
            AddScript(348, sql);

            sql = "INSERT INTO `urls_nfce` VALUES ('PI', 2, 'https://www.sefaz.pi.gov.br/nfce/qrcode', 'https://www.sefaz.pi.gov.br/nfce/consulta');";
            AddScript(349, sql);

            // Both columns are added in one ALTER with NOT NULL defaults of 0 and ''.
            sql = "alter table fn1_aux add column codfin_baixa int(11) not null default 0, add column nomefin_baixa VARCHAR(50) not null default ''";
            AddScript(350, sql);


            // ver_self defaults to '', and dt_selfdll is a nullable date.
            sql = "alter table cadecf_dados add column ver_self VARCHAR(15) not null default '', add column dt_selfdll date null default null";
            AddScript(351, sql);

            // Existing rows get consumo_indevido 0 before scripts 353 and 354 set 1 for the listed
            // codes.
            sql = "ALTER TABLE erros_humanizados_tipo_nfce ADD COLUMN consumo_indevido INT(1) NOT NULL DEFAULT 0";
            AddScript(352, sql);

            // This only ever sets 1; listed rows never go back to 0. Script 354 repeats this list
            // and adds more codes, so a row listed in both ends at 1 either way.
            sql = "update erros_humanizados_tipo_nfce set consumo_indevido = 1 where rejeicao in (204, 208, 237, 291, 483, 539, 629, 778, 865, 866, 869, 878, 965, 382, 383, 386, 591, 610, 611, 704, 725, 750, 884, 963)";
            AddScript(353, sql);

            // The first 24 codes repeat script 353's list, and the other 16 are new. Rows not
            // listed stay at 0.
            sql = "update erros_humanizados_tipo_nfce set consumo_indevido = 1 where rejeicao in (204, 208, 237, 291, 483, 539, 629, 778, 865, 866, 869, 878, 965, 382, 383, 386, 591, 610, 611, 704, 725, 750, 884, 963, 126, 213, 218, 220, 230, 275, 297, 385, 437, 464, 479, 531, 535, 537, 564, 569)";
            AddScript(354, sql);

            // This runs after scripts 348 and 349 and changes url_qrcode on every PI row.
            sql = "UPDATE urls_nfce SET URL_QRCODE = 'https://www.sefaz.pi.gov.br/nfce/qrcode?' WHERE ESTADO = 'PI';";
            AddScript(355, sql);

            // This insert names estado, ambiente, url_qrcode and url_consulta, so it does not
            // depend on column order.
            sql = "INSERT INTO urls_nfce (estado, ambiente, url_qrcode, url_consulta) VALUES ('CE', 1, 'http://nfce.sefaz.ce.gov.br/pages/ShowNFCe.html?', 'http://nfce.sefaz.ce.gov.br/pages/consultaNota.jsf');";
            AddScript(356, sql);

            sql = "INSERT INTO urls_nfce (estado, ambiente, url_qrcode, url_consulta) VALUES ('CE', 2, 'http://nfceh.sefaz.ce.gov.br/pages/ShowNFCe.html?', 'http://nfceh.sefaz.ce.gov.br/pages/consultaNota.jsf');";
            AddScript(357, sql);

            sql = "INSERT INTO `urls_nfce` VALUES ('PI', 1, 'https://www.sefaz.pi.gov.br/nfce/consulta\u200B', 'https://www.sefaz.pi.gov.br/nfce/consulta\u200B');";
            AddScript(358, sql);

            sql = "INSERT INTO `urls_nfce` VALUES ('PI', 2, 'https://www.sefaz.pi.gov.br/nfce/consulta\u200B', 'https://www.sefaz.pi.gov.br/nfce/consulta\u200B');";
            AddScript(359, sql);

            // Creates idx_logcancel_analise on six columns of logcancel. CREATE INDEX fails if the
            // name already exists.
            sql = $"CREATE INDEX idx_logcancel_analise ON logcancel (empresa, data, caixa, cupom, tipo, tipocancel)";
            AddScript(360, sql);

            // Existing rows take the fixed default datetime written in the text.
            sql = $"ALTER TABLE wslinear_configuracoes ADD COLUMN data_limite_proc_ant DATETIME DEFAULT '2025-11-01 00:00:00'";
            AddScript(364, sql);

            // Scripts 365 to 367 add the same idx_saltos index to three tables that share the
            // caixa, loja, serie and num_nfce columns.
            sql = $"ALTER TABLE wslinear1125_arqs ADD INDEX idx_saltos (caixa, loja, serie, num_nfce)";
            AddScript(365, sql);

            sql = $"ALTER TABLE wslinear1225_arqs ADD INDEX idx_saltos (caixa, loja, serie, num_nfce)";
            AddScript(366, sql);

            sql = $"ALTER TABLE wslinear1025_arqs ADD INDEX idx_saltos (caixa, loja, serie, num_nfce)";
            AddScript(367, sql);

            // Scripts 368 and 369 add nullable VARCHAR columns with default ''.
            sql = $"ALTER TABLE `wslinear_processamento` ADD COLUMN `pdv_logs_procs` VARCHAR(150) NULL DEFAULT ''";
            AddScript(368, sql);

            sql = $"ALTER TABLE `wslinear_processamento` ADD COLUMN `email_destinatario` VARCHAR(200) NULL DEFAULT ''";
            AddScript(369, sql);

            // Only the description of process 125 changes.
            sql = $"update monitor_processamentos set descricao = 'SmartTEF - Envio de Vendas' where id_processamento = 125";
            AddScript(370, sql);

            // Adds rejection 960 with err_tipo 2, contingencia 1 and consumo_indevido 1. Script
            // 372 adds the matching text row with err_tipo 2 and err_codigo 960.
            sql = $"INSERT INTO `erros_humanizados_tipo_nfce` (`rejeicao`, `err_tipo`, `contingencia`, `consumo_indevido`) VALUES (960, 2, 1, 1);";
            AddScript(371, sql);

            sql = $"INSERT INTO `erros_humanizados` (`err_tipo`, `err_codigo`, `err_descricao_view`) VALUES (2, 960, 'Rejeição: Obrigatório o preenchimento de Grupo de Tributação do ICMS monofásica sobre combustíveis');";
            AddScript(372, sql);

            // The primary key is the flag column itself, so each value of executar can appear in
            // at most one row.
            sql = $"create table if not exists scanntech_fechamentos_reenvio (executar smallint(1) not null default 0, primary key (executar)) engine={Ini.Engine}";
            AddScript(378, sql);

            // This is the last call in Setup, so script 379 is the final entry in Collection.
            sql = $"update monitor_processamentos set descricao = 'DorvaTro - Validação Fiscal de Produtos' where id_processamento = 131";
            AddScript(379, sql);
        }

        /// <summary>
        /// Creates help_gman on the repository connection. It returns without doing anything when
        /// DBHelper.ExecucaoPermitida rejects the statement.
        /// </summary>
        public static void CriaTabelaControleMonitor()
        {
            // Any exception from the permission check, the connection or the query lands in the
            // catch below.
            try
            {
                // The check receives the full CREATE TABLE text, so its decision is based on that
                // statement.
                if (!DBHelper.ExecucaoPermitida(SQL_CREATE_TABELA_HELP_GMAN))
                {
                    return;
                }

                // The using block disposes the connection even when the query throws.
                using (var con = DBHelper.ConexaoBD(BancoConexao.repositorio))
                {
                    // The statement has no IF NOT EXISTS, so on a repository where help_gman
                    // exists it throws, and the catch logs the error and rethrows it.
                    BaseModel.ExecutaQuery(SQL_CREATE_TABELA_HELP_GMAN, con);
                }
            }
            catch (Exception ex)
            {
                // The error is logged with this method's identity. The bare throw then rethrows it
                // with its original stack trace, so callers still see the failure.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        /// <summary>
        /// Creates the migration table only if it is missing, then runs the versao column check.
        /// </summary>
        public static void CriarTabelaMigration()
        {
            // The catch only rethrows, so a failure in either step reaches the caller.
            try
            {

                // The table check and the create use the calls without a connection argument,
                // while the column check below names the repository connection explicitly.
                if (!DBHelper.TabelaExistente("migration"))
                {
                    // SQL_CREATE_TABELA_MIGRATION has no IF NOT EXISTS, so only the check above
                    // keeps this step from failing on an existing table.
                    BaseModel.ExecutaQuery(SQL_CREATE_TABELA_MIGRATION);
                }

                if (!DBHelper.ExisteCampoTabela("migration", "versao", BancoConexao.repositorio))
                {
                    BaseModel.ExecutaQuery("ALTER TABLE migration CHANGE COLUMN versao versao VARCHAR(50) NOT NULL DEFAULT ''");
                }
            }
            catch
            {
                // Only rethrows; the exception reaches the caller unchanged.
                throw;
            }
        }

        /// <summary>
        /// Declared after Setup in the file, but only read when Setup runs, after type
        /// initialization. The value is therefore already set when script 141 uses it. It targets
        /// the control table in the repository database.
        /// </summary>
        public static string SQL_CONTROL_LICENSE = $"alter table {Ini.NomeBancoRepositorio}.control add column license VARCHAR(50)";

    }
}
