-- MideZo monitor service: its own tables (final shape of what Migration/Scripts build; the
-- scripts that add these columns again count as done) and the ERP tables its jobs read.
CREATE TABLE IF NOT EXISTS monitor_processamentos (
  id_processamento int(10) NOT NULL DEFAULT 0,
  descricao varchar(100) NULL DEFAULT NULL,
  periodicidade smallint(1) NULL DEFAULT NULL,
  hora_prevista_execucao time NULL DEFAULT NULL,
  data_proxima_execucao date NULL DEFAULT NULL,
  data_hora_ultima_execucao datetime NULL DEFAULT NULL,
  referencia_classe varchar(255) NULL DEFAULT NULL,
  possui_erro smallint(1) NOT NULL DEFAULT 0,
  msg text NOT NULL,
  data_hora_erro datetime NULL,
  intervalo int NOT NULL DEFAULT 0,
  habilitado smallint(1) NOT NULL DEFAULT 1,
  intervalo_erro int(11) NOT NULL DEFAULT 0,
  continuo smallint(1) NOT NULL DEFAULT 0,
  configuravel smallint(1) NOT NULL DEFAULT 0,
  execucao_imediata smallint(1) NOT NULL DEFAULT 0,
  grupo_processamento_id int NOT NULL DEFAULT 0,
  running smallint(1) NOT NULL DEFAULT 0,
  possui_dependencia_dorvatro smallint(1) NOT NULL DEFAULT 0,
  versao_minima_dorvatro int NULL DEFAULT NULL,
  executa_em_paralelo smallint(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (id_processamento)
) COLLATE='latin1_swedish_ci';

CREATE TABLE IF NOT EXISTS monitor_tarefas (
  id_tarefa int(10) NOT NULL,
  periodicidade int(10) NULL DEFAULT NULL,
  comando longtext NOT NULL,
  campos_retorno longtext NOT NULL,
  data_execucao datetime NULL DEFAULT NULL,
  data_prox_execucao datetime NULL DEFAULT NULL,
  executado smallint(1) NOT NULL DEFAULT 0,
  condicao longtext NULL,
  erro_executacao longtext NULL,
  data_retorno datetime NULL DEFAULT NULL,
  retornado smallint(1) NOT NULL DEFAULT 0,
  erro_retorno longtext NULL,
  estrutura smallint(1) NULL DEFAULT NULL,
  api_uri longtext NULL,
  operacao smallint(1) NULL DEFAULT NULL,
  tipo_execucao smallint(1) NULL DEFAULT NULL,
  msg_retorno longtext NULL,
  PRIMARY KEY (id_tarefa)
) COLLATE='latin1_swedish_ci';

CREATE TABLE IF NOT EXISTS monitor_grupo_processamentos (
  id int NOT NULL DEFAULT 1 PRIMARY KEY,
  descricao varchar(255)
);

CREATE TABLE IF NOT EXISTS relacao_grupo_processamento_monitor_processamento (
  id int AUTO_INCREMENT PRIMARY KEY,
  id_processamento int NOT NULL DEFAULT 0,
  id_grupo_processamento int NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS migration (
  id MEDIUMINT(9) NOT NULL,
  versao VARCHAR(50) NOT NULL DEFAULT '',
  executado INT(11) NOT NULL DEFAULT 1,
  msg longtext NOT NULL,
  PRIMARY KEY (id)
) COMMENT='Tabela para controlar execução dos scripts do Linear Monitor' COLLATE='latin1_swedish_ci';

CREATE TABLE IF NOT EXISTS help_gman (
  id INT(10) NOT NULL AUTO_INCREMENT,
  token VARCHAR(255) NOT NULL DEFAULT '',
  server_key VARCHAR(255) NOT NULL DEFAULT '',
  active SMALLINT(1) NOT NULL DEFAULT 0,
  running SMALLINT(1) NOT NULL DEFAULT 0,
  server_name VARCHAR(50) NOT NULL DEFAULT '',
  permissions VARCHAR(50) NOT NULL DEFAULT '',
  enabled SMALLINT(1) NOT NULL DEFAULT 0,
  customer_id VARCHAR(14) NULL DEFAULT NULL,
  serverkey_type INT(5) NOT NULL DEFAULT 0,
  service_environment VARCHAR(50) NOT NULL DEFAULT '',
  health_check_started_at DATETIME NULL DEFAULT NULL,
  health_check_enabled SMALLINT(1) NOT NULL DEFAULT 0,
  version VARCHAR(50) NOT NULL DEFAULT '0',
  PRIMARY KEY (id)
) COLLATE='latin1_swedish_ci';

-- ERP tables the monitor's jobs read (columns as the code reads them).
-- LinearMonitorCommons.Helper.RecuperarParametro filters on controle = 0 (parametro and versao are
-- also declared by 020_dorveto.sql, loaded later, with the same key columns).
CREATE TABLE IF NOT EXISTS parametro (
  empresa int(4) NOT NULL DEFAULT 9999,
  pr_chave varchar(60) NOT NULL DEFAULT '',
  pr_valor varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (empresa, pr_chave)
);
ALTER TABLE parametro ADD COLUMN IF NOT EXISTS controle smallint(1) NOT NULL DEFAULT 0;
-- ProcessarRegistroEstoque (83) copies these es1 columns into the monthly diarioMMyy table.
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es2_qatu decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_prcompra decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_prcusto decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_prvarejo decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_prcustomedio decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_ativo char(1) NOT NULL DEFAULT '1';
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_suspenso int(1) NOT NULL DEFAULT 0;
-- WMS Quebec jobs (28-30) mark their steps here; the row ids are StatusIntegracao.TipoAtividade.
CREATE TABLE IF NOT EXISTS quebec_status_integracao (
  id int NOT NULL PRIMARY KEY,
  descricao varchar(60) NOT NULL DEFAULT '',
  executado smallint(1) NOT NULL DEFAULT 0,
  entidade_atual varchar(100) NOT NULL DEFAULT ''
);
INSERT IGNORE INTO quebec_status_integracao (id, descricao) VALUES
  (1, 'inicio'), (2, 'selecionandoIntegracao'), (3, 'linearWmsQuebecServicesDll'), (4, 'enviadoQuebec'),
  (5, 'importadoBancoDados'), (6, 'atualizadoFila'), (7, 'concluido');
-- The repository database (in a local install the "mysql" schema, BancoConexao.repositorio) keeps
-- its own help_gman copy; Migration's integrity check reads it.
CREATE TABLE IF NOT EXISTS mysql.help_gman LIKE help_gman;
-- The repository's licence control row (MysqlControl / RenovacaoLicenca); Migration adds license.
CREATE TABLE IF NOT EXISTS mysql.control (
  mydate varchar(255) NOT NULL DEFAULT '',
  mycontrol varchar(255) NOT NULL DEFAULT '',
  mytable varchar(255) NOT NULL DEFAULT '',
  mynum int NOT NULL DEFAULT 0
);
-- The backup flag the dispatcher reads before each pass (Helper.BackupEmExecucao): a database of
-- its own, as DatabaseManager names it after BancoConexao.help_gman (not the help_gman tables
-- above); a control row with a non-empty backup means a backup is running.
CREATE DATABASE IF NOT EXISTS help_gman;
CREATE TABLE IF NOT EXISTS help_gman.control (
  backup varchar(255) NOT NULL DEFAULT ''
);
-- Empresa (016 model) reads the distribution-centre flag of each company.
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS emp_centdist smallint(1) NOT NULL DEFAULT 0;
-- The ERP's full version; without its dots it is compared with versao_minima_dorvatro by the dispatcher.
CREATE TABLE IF NOT EXISTS versao (id int NOT NULL DEFAULT 1 PRIMARY KEY);
ALTER TABLE versao ADD COLUMN IF NOT EXISTS versao_completa varchar(20) NOT NULL DEFAULT '0';
-- ApagaMovPreco (34) keeps the latest MOVPRECO_DIAS dates of price movements.
CREATE TABLE IF NOT EXISTS movpreco (
  id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  es1_cod int NOT NULL DEFAULT 0,
  es1_empresa smallint(3) NOT NULL DEFAULT 1,
  data date NOT NULL,
  prvarejo_ant decimal(16,3) NOT NULL DEFAULT 0,
  prvarejo decimal(16,3) NOT NULL DEFAULT 0
);
-- LimparPedidosParciais (84) drops partial orders recovered more than a day ago.
CREATE TABLE IF NOT EXISTS pedidos_recuperados (
  id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ultima_atualizacao datetime NULL
);
CREATE TABLE IF NOT EXISTS pedido_recuperado_dados (
  id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_pedido_recuperado int NOT NULL DEFAULT 0,
  dados longtext NULL
);

-- Columns the monitor's scripts 314, 338 and 339 add to WSLinear's voided-number table; the
-- panel's export and gap tabs read them.
ALTER TABLE wslinear_fxinut ADD COLUMN IF NOT EXISTS mes_salto varchar(10) NULL DEFAULT NULL;
ALTER TABLE wslinear_fxinut ADD COLUMN IF NOT EXISTS statusGed int(1) NOT NULL DEFAULT 0;
ALTER TABLE wslinear_fxinut ADD COLUMN IF NOT EXISTS idGED decimal(16,3) NOT NULL DEFAULT 0;
