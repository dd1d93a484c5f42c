-- DorveTo (WSLinear API): the tables its start (Estrutura, run from versao_wslinear = 0)
-- builds, in their final shape, and the ERP tables its start and routes read. Estrutura's own
-- CREATE/ALTER statements then find them in place (their errors are ignored by design).

CREATE TABLE IF NOT EXISTS versao (id int NOT NULL DEFAULT 1 PRIMARY KEY);
ALTER TABLE versao ADD COLUMN IF NOT EXISTS versao_wslinear int(10) NOT NULL DEFAULT 0;
ALTER TABLE versao ADD COLUMN IF NOT EXISTS versao_wslinearservice varchar(60) NOT NULL DEFAULT '';
INSERT INTO versao (versao_wslinear) SELECT 0 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM versao);

CREATE TABLE IF NOT EXISTS parametro (
  empresa int(4) NOT NULL DEFAULT 9999,
  pr_chave varchar(60) NOT NULL DEFAULT '',
  pr_valor varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (empresa, pr_chave)
);

-- start: Estrutura's own tables
CREATE TABLE IF NOT EXISTS wslinear_processamento (
  id int NOT NULL AUTO_INCREMENT, status int(1) NOT NULL DEFAULT 0, loja int(3) NOT NULL DEFAULT 0,
  data date DEFAULT NULL, caixa int(4) NOT NULL DEFAULT 0, serie int(3) NOT NULL DEFAULT 0,
  num_nfce int(10) NOT NULL DEFAULT 0, rv int(10) NOT NULL DEFAULT 0, tipoproc int(1) NOT NULL DEFAULT 0,
  situacao text, dhProcessamento date DEFAULT NULL, horaProcessamento time DEFAULT NULL,
  TipoExecucao int(1) DEFAULT 0, CodRej int(4) DEFAULT 0, processamento_id int(10) NOT NULL DEFAULT 0,
  PRIMARY KEY (id), KEY idx_ws01 (data), KEY idx_ws02 (data, loja)
);
CREATE TABLE IF NOT EXISTS wslinear_processamento_dados (
  processamento_executado int(1) DEFAULT 0,
  processamento_id int(10) NOT NULL DEFAULT 0,
  processamento_descricao varchar(100) DEFAULT NULL,
  processamento_erro longtext,
  processamento_qtdregistros int DEFAULT 0
);
CREATE TABLE IF NOT EXISTS wslinear_cxlive (
  caixa int(3) NOT NULL DEFAULT 0, loja int(3) NOT NULL DEFAULT 0, datahora timestamp,
  IpCaixa varchar(20), PRIMARY KEY (caixa, loja)
);
CREATE TABLE IF NOT EXISTS wslinear_usuarios (
  id int(11) NOT NULL AUTO_INCREMENT, login varchar(255) NOT NULL DEFAULT '',
  senha varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS wslinear_tokens (
  id int(11) NOT NULL AUTO_INCREMENT, valor longtext NULL, expira_em int(11) NULL DEFAULT NULL,
  data_hora_geracao datetime NULL DEFAULT NULL, id_usuario int(11) NULL, PRIMARY KEY (id)
);
ALTER TABLE wslinear_tokens ADD COLUMN IF NOT EXISTS id_usuario int(11) NULL;
CREATE TABLE IF NOT EXISTS cydero_tokens LIKE wslinear_tokens;
CREATE TABLE IF NOT EXISTS wslinear_permissoes (
  id int(11) NOT NULL AUTO_INCREMENT, codigo_permissao int(11) NOT NULL, descricao varchar(255) NOT NULL,
  PRIMARY KEY (id), UNIQUE KEY (codigo_permissao)
);
CREATE TABLE IF NOT EXISTS wslinear_usuario_permissoes (
  id int(11) NOT NULL AUTO_INCREMENT, codigo_permissao int(11) NOT NULL, id_usuario int(11) NOT NULL,
  PRIMARY KEY (id), UNIQUE KEY (codigo_permissao, id_usuario)
);
CREATE TABLE IF NOT EXISTS wslinear_erros_ged (
  id_ws int(12) NOT NULL DEFAULT 0, nometabela char(20) NOT NULL DEFAULT '', status int(3) NOT NULL DEFAULT 0,
  descricao varchar(75) NOT NULL DEFAULT '', tipofalha int(3) NOT NULL DEFAULT 0, payload_error longtext
);
CREATE TABLE IF NOT EXISTS wslinear_restricoes_retornos (
  cod_block int(5) NOT NULL DEFAULT 0, desc_block varchar(500) NOT NULL DEFAULT '',
  bloqueio int(1) NOT NULL DEFAULT 0, dias_aviso int(5) NOT NULL DEFAULT 0, PRIMARY KEY (cod_block)
);
CREATE TABLE IF NOT EXISTS wstransportador_configuracoes (
  id smallint(1) unsigned NOT NULL DEFAULT 1, habilitado smallint(1) unsigned NOT NULL DEFAULT 0,
  identificador varchar(150) NOT NULL DEFAULT '', habilitar_todos_pdvs smallint(1) unsigned NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS shipay_auth_tokens (
  loja int(11) NOT NULL, caixa varchar(5) NOT NULL, acess_token mediumtext NULL, refresh_token mediumtext NULL,
  expiration_date datetime NULL DEFAULT NULL, PRIMARY KEY (caixa, loja)
);
CREATE TABLE IF NOT EXISTS shipay_sysauth_tokens (
  id int(11) NOT NULL, acess_token varchar(450) NULL DEFAULT NULL, refresh_token varchar(450) NULL DEFAULT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS servicos_webservices_nfce (
  id int(11) NOT NULL AUTO_INCREMENT, servico varchar(100) NULL DEFAULT NULL, PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS webservices_nfce (
  autorizador varchar(4) NOT NULL DEFAULT '', versao double(9,2) NOT NULL, modelo varchar(10) NOT NULL,
  ambiente smallint(1) NOT NULL, servico_id int(11) NOT NULL, url varchar(200) NOT NULL DEFAULT '',
  data_alteracao timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (autorizador, versao, modelo, ambiente, servico_id), KEY servico (servico_id)
);
CREATE TABLE IF NOT EXISTS urls_nfce (
  estado char(2) NOT NULL, ambiente smallint(1) NOT NULL, url_qrcode varchar(200) NOT NULL DEFAULT '',
  url_consulta varchar(200) NOT NULL DEFAULT '', PRIMARY KEY (estado, ambiente)
);
CREATE TABLE IF NOT EXISTS es1_combustivel (
  es1_cod int(10) NOT NULL DEFAULT 0, es1_empresa smallint(3) NOT NULL DEFAULT 1, origem smallint(1) NOT NULL DEFAULT 0,
  ibge smallint(3) NOT NULL DEFAULT 0, percentual decimal(16,5) NOT NULL DEFAULT 0, umtrib varchar(2) NOT NULL DEFAULT '',
  qtrib decimal(16,3) NOT NULL DEFAULT 0, adremicms decimal(16,5) NOT NULL DEFAULT 0,
  PRIMARY KEY (es1_cod, es1_empresa)
);

-- Scudra purchase orders (PUT api/Operacao, DELETE api/Pedido/{id})
CREATE TABLE IF NOT EXISTS cm11 (cm11_num bigint NOT NULL DEFAULT 0, cm11_empresa int NOT NULL DEFAULT 0, PRIMARY KEY (cm11_num, cm11_empresa));
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cg2_cod int NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cg9_cod int NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS fn4_cod int NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_data date NULL;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_dtfat date NULL;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_dtentrega date NULL;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_total decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_frete decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_tipofrete varchar(30) NOT NULL DEFAULT '';
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_obs varchar(255) NOT NULL DEFAULT '';
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cmd_num varchar(20) NULL;
CREATE TABLE IF NOT EXISTS cm11a (cm11_num bigint NOT NULL DEFAULT 0, cm11_empresa int NOT NULL DEFAULT 0, cm11_item int NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0, PRIMARY KEY (cm11_num, cm11_empresa, cm11_item, es1_cod));
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_quant decimal(16,3) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_prcompra decimal(16,4) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cg2_cod int NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS cm11b (
  cm11_num bigint NOT NULL DEFAULT 0, cm11_empresa int NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0,
  quant decimal(16,3) NOT NULL DEFAULT 0, tipo char(1) NOT NULL DEFAULT '', pedido bigint NOT NULL DEFAULT 0,
  filial int NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS cm11_ac1 (
  cm11_num bigint NOT NULL DEFAULT 0, cm11_empresa int NOT NULL DEFAULT 0, st_tipolancamento int NOT NULL DEFAULT 0,
  cg2_chave int NOT NULL DEFAULT 0, fn4_cod int NOT NULL DEFAULT 0, st_tipotitulo int NOT NULL DEFAULT 0,
  st_condicaonegociacao int NOT NULL DEFAULT 0, cg9_cod int NOT NULL DEFAULT 0, ac1_resp varchar(100) NOT NULL DEFAULT '',
  ac1_cpfresp varchar(20) NOT NULL DEFAULT '', PRIMARY KEY (cm11_num, cm11_empresa)
);
CREATE TABLE IF NOT EXISTS cg2 (cg2_cod int NOT NULL DEFAULT 0 PRIMARY KEY);
ALTER TABLE cg2 ADD COLUMN IF NOT EXISTS cg2_cgc varchar(20) NOT NULL DEFAULT '';

-- PUT api/Integracao
CREATE TABLE IF NOT EXISTS Integracao_Logs (
  id int(10) NOT NULL AUTO_INCREMENT, nome_integracao varchar(25) NOT NULL DEFAULT '', data date DEFAULT NULL,
  hora varchar(25) NOT NULL DEFAULT '', filial int(3) NOT NULL DEFAULT 0, origem varchar(25) NOT NULL DEFAULT '',
  id_origem varchar(25) NOT NULL DEFAULT '', url varchar(255) NOT NULL DEFAULT '', retorno longtext, payload longtext,
  status int(1) NOT NULL DEFAULT 0, PRIMARY KEY (id)
);

-- GET api/Sgr/Carga/Data/{cnpj}: the date of the last SGR load per company
CREATE TABLE IF NOT EXISTS carga_sgr (
  empresa varchar(20) NOT NULL DEFAULT '', data_exportacao datetime NULL, PRIMARY KEY (empresa)
);
