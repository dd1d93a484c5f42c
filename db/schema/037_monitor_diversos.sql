-- Monitor jobs 18, 60, 63 and 93 and the SGWeb partners: the tables and columns they read and
-- write that no other schema file or monitor migration creates.

-- Scudra daily sales (job 60) and the SGWeb partners read the customer's phone.
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_fone varchar(20) NOT NULL DEFAULT '';

-- PDV load returns (job 18): one status row per load and till.
CREATE TABLE IF NOT EXISTS carga_pdv_status (controle bigint NOT NULL, caixa varchar(3) NOT NULL DEFAULT '', data_hora_recebimento datetime NULL, data_hora_processamento datetime NULL, status int NOT NULL DEFAULT 0, mensagem varchar(255) NOT NULL DEFAULT '', md5_exe varchar(64) NOT NULL DEFAULT '', md5_cupom varchar(64) NOT NULL DEFAULT '', PRIMARY KEY (controle, caixa));

-- Humanized messages (job 63); the monitor's migration only alters these tables.
CREATE TABLE IF NOT EXISTS erros_humanizados (err_tipo int NOT NULL DEFAULT 0, err_codigo int NOT NULL DEFAULT 0, err_descricao_view varchar(500) NOT NULL DEFAULT '', err_ativo smallint(1) NOT NULL DEFAULT 0, err_mysql smallint(1) NOT NULL DEFAULT 0, err_modificado_em datetime NULL, id_integracao int(11) NOT NULL DEFAULT 0, KEY (err_tipo, err_codigo), KEY (id_integracao));
ALTER TABLE erros_humanizados ADD COLUMN IF NOT EXISTS err_descricao_view varchar(500) NOT NULL DEFAULT '';
ALTER TABLE erros_humanizados ADD COLUMN IF NOT EXISTS err_ativo smallint(1) NOT NULL DEFAULT 0;
ALTER TABLE erros_humanizados ADD COLUMN IF NOT EXISTS err_mysql smallint(1) NOT NULL DEFAULT 0;
ALTER TABLE erros_humanizados ADD COLUMN IF NOT EXISTS err_modificado_em datetime NULL;
ALTER TABLE erros_humanizados ADD COLUMN IF NOT EXISTS id_integracao int(11) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS erros_humanizados_tipo (err_tipo int NOT NULL, descricao varchar(100) NOT NULL DEFAULT '', PRIMARY KEY (err_tipo));
CREATE TABLE IF NOT EXISTS erros_humanizados_tipo_nfce (rejeicao int NOT NULL, err_tipo int NOT NULL DEFAULT 0, contingencia smallint(1) NOT NULL DEFAULT 0, consumo_indevido int(1) NOT NULL DEFAULT 0, PRIMARY KEY (rejeicao, err_tipo));
ALTER TABLE erros_humanizados_tipo_nfce ADD COLUMN IF NOT EXISTS consumo_indevido int(1) NOT NULL DEFAULT 0;

-- ZenbeZo update (job 93): the latest POS update package and its version.
CREATE TABLE IF NOT EXISTS versao_zenbezo (id int NOT NULL AUTO_INCREMENT, arquivo longblob NULL, arquivo_tamanho int(10) NOT NULL DEFAULT 0, codigo_versao varchar(50) NOT NULL DEFAULT '1.0.0.0', PRIMARY KEY (id));
ALTER TABLE versao_zenbezo ADD COLUMN IF NOT EXISTS arquivo_tamanho int(10) NOT NULL DEFAULT 0;
ALTER TABLE versao_zenbezo ADD COLUMN IF NOT EXISTS codigo_versao varchar(50) NOT NULL DEFAULT '1.0.0.0';
