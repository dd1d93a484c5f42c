-- 012 EvneNex / 006 / 018: tables the shared core reads (columns as the code reads them).
-- parametro, versao, webservices_nfce, urls_nfce, cydero_fxinut, help_gman and
-- wstransportador_configuracoes come from the other parts' files; the monthly
-- wslinearMMyy_arqs, logerro and the gap-search work tables are created by the code itself.

CREATE TABLE IF NOT EXISTS empresa (
  emp_codigo varchar(4) NOT NULL DEFAULT '',
  emp_razao varchar(100) NOT NULL DEFAULT '',
  emp_fantasia varchar(100) NOT NULL DEFAULT '',
  emp_cgc varchar(20) NOT NULL DEFAULT '',
  emp_inscestadual varchar(20) NOT NULL DEFAULT '',
  emp_ie varchar(20) NOT NULL DEFAULT '',
  emp_endereco varchar(100) NOT NULL DEFAULT '',
  emp_numero varchar(10) NOT NULL DEFAULT '',
  emp_bairro varchar(60) NOT NULL DEFAULT '',
  emp_cidade varchar(60) NOT NULL DEFAULT '',
  emp_cidadeibge varchar(10) NOT NULL DEFAULT '',
  emp_cep varchar(10) NOT NULL DEFAULT '',
  emp_uf varchar(2) NOT NULL DEFAULT '',
  emp_ufibge int(2) NOT NULL DEFAULT 0,
  emp_csc varchar(60) NOT NULL DEFAULT '',
  emp_idtoken int(6) NOT NULL DEFAULT 0,
  emp_regime int(1) NOT NULL DEFAULT 1,
  emp_matriz int(1) NOT NULL DEFAULT 0,
  emp_ativa int(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (emp_codigo)
);

-- 011 may have created empresa first with only the columns it reads.
ALTER TABLE empresa
  ADD COLUMN IF NOT EXISTS emp_razao varchar(100) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_fantasia varchar(100) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_cgc varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_inscestadual varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_ie varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_endereco varchar(100) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_numero varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_bairro varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_cidade varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_cidadeibge varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_cep varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_uf varchar(2) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_ufibge int(2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS emp_csc varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS emp_idtoken int(6) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS emp_regime int(1) NOT NULL DEFAULT 1,
  ADD COLUMN IF NOT EXISTS emp_matriz int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS emp_ativa int(1) NOT NULL DEFAULT 1;

CREATE TABLE IF NOT EXISTS empresa_cert (
  emp_codigo varchar(4) NOT NULL DEFAULT '',
  cer_pass varchar(100) NULL DEFAULT NULL,
  cer_a1 longblob NULL,
  PRIMARY KEY (emp_codigo)
);

CREATE TABLE IF NOT EXISTS usuario (
  us_cod int(6) NOT NULL DEFAULT 0,
  us_nome varchar(60) NOT NULL DEFAULT '',
  us_sigla varchar(10) NOT NULL DEFAULT '',
  us_senha varchar(30) NOT NULL DEFAULT '',
  operador int(6) NOT NULL DEFAULT 0,
  ativo int(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (us_cod)
) DEFAULT CHARSET=latin1;

CREATE TABLE IF NOT EXISTS operador (
  numero int(6) NOT NULL DEFAULT 0,
  nome varchar(60) NOT NULL DEFAULT '',
  permissao varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (numero)
);

CREATE TABLE IF NOT EXISTS st_motivocancelamentopdv (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(100) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);

CREATE TABLE IF NOT EXISTS ctb_tabelasexternas (
  id int(10) NOT NULL AUTO_INCREMENT,
  nomearquivo varchar(60) NOT NULL DEFAULT '',
  nometabela varchar(60) NOT NULL DEFAULT '',
  versao varchar(30) NOT NULL DEFAULT '',
  datahoralog datetime NULL DEFAULT NULL,
  datahoraimportacao datetime NULL DEFAULT NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS cydero_configuracoes (
  id int(10) NOT NULL AUTO_INCREMENT,
  base_url varchar(255) NOT NULL DEFAULT '',
  habilitado int(1) NOT NULL DEFAULT 0,
  porta_liberada_no_firewall int(1) NOT NULL DEFAULT 0,
  possui_erro int(1) NOT NULL DEFAULT 0,
  mensagem_erro varchar(500) NULL DEFAULT NULL,
  log_servidor_habilitado int(1) NOT NULL DEFAULT 0,
  log_servidor_dias int(4) NOT NULL DEFAULT 0,
  data_hora_ultimo_ping datetime NULL DEFAULT NULL,
  PASTACONT varchar(255) NULL DEFAULT NULL,
  PASTAPEND varchar(255) NULL DEFAULT NULL,
  PROCESSARCONTPEND int(1) NULL DEFAULT 1,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS wslinear_configuracoes (
  id int(10) NOT NULL AUTO_INCREMENT,
  base_url varchar(255) NOT NULL DEFAULT '',
  habilitado int(1) NOT NULL DEFAULT 0,
  porta_liberada_no_firewall int(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS wslinear_configuracoes_lojas (
  id int(10) NOT NULL AUTO_INCREMENT,
  loja int(3) NOT NULL DEFAULT 0,
  RX varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS wslinear_fxinut (
  id int(10) NOT NULL AUTO_INCREMENT,
  Data date NULL,
  Caixa int(3) NOT NULL DEFAULT 0,
  Serie int(3) NOT NULL DEFAULT 0,
  Filial int(3) NOT NULL DEFAULT 0,
  NumINI int(9) NOT NULL DEFAULT 0,
  NumFIM int(9) NOT NULL DEFAULT 0,
  nProt varchar(30) NULL DEFAULT NULL,
  XMLNFCE_INUT longtext NULL DEFAULT NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS auditoria (
  codigo int(10) NOT NULL AUTO_INCREMENT,
  data date NULL DEFAULT NULL,
  hora time NULL DEFAULT NULL,
  usuario int(6) NOT NULL DEFAULT 0,
  modulo varchar(100) NOT NULL DEFAULT '',
  operacao varchar(30) NOT NULL DEFAULT '',
  historico text NULL,
  csql longtext NULL,
  restaurado varchar(10) NULL DEFAULT NULL,
  empresa int(4) NOT NULL DEFAULT 0,
  nome_computador varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (codigo)
);

-- Products and tax tables read when an NFC-e XML is rebuilt from the sales logs
-- (the monthly logNNNvendaMMyy / logNNNfinyyMM tables come from the PDV).
CREATE TABLE IF NOT EXISTS es1 (
  es1_cod bigint NOT NULL DEFAULT 0,
  es1_empresa int(4) NOT NULL DEFAULT 1,
  es1_st varchar(5) NOT NULL DEFAULT '',
  es1_producao int(1) NOT NULL DEFAULT 0,
  es1_ncm varchar(10) NOT NULL DEFAULT '',
  es1_cest varchar(10) NOT NULL DEFAULT '',
  es1_tribtot decimal(10,2) NOT NULL DEFAULT 0,
  es1_tribestadual decimal(10,2) NOT NULL DEFAULT 0,
  es1_tribmunicipal decimal(10,2) NOT NULL DEFAULT 0,
  es1_um varchar(6) NOT NULL DEFAULT 'UN',
  es1_origem int(1) NOT NULL DEFAULT 0,
  es1_acrescimo_pdv decimal(10,2) NOT NULL DEFAULT 0,
  es1_beneficio varchar(10) NOT NULL DEFAULT '',
  es1_tributacao int(4) NOT NULL DEFAULT 0,
  es1_icmsent int(4) NOT NULL DEFAULT 0,
  es1_combustivel int(1) NOT NULL DEFAULT 0,
  es1_vpart decimal(10,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (es1_cod, es1_empresa)
);

-- 011 may have created es1 first with only the columns it reads.
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_st varchar(5) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_producao int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_ncm varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_cest varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_tribtot decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_tribestadual decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_tribmunicipal decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_um varchar(6) NOT NULL DEFAULT 'UN',
  ADD COLUMN IF NOT EXISTS es1_origem int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_acrescimo_pdv decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_beneficio varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_tributacao int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_icmsent int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_combustivel int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_vpart decimal(10,2) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS es1p (
  es1_cod bigint NOT NULL DEFAULT 0,
  es1_codbarra varchar(14) NOT NULL DEFAULT '',
  es1_compl varchar(120) NOT NULL DEFAULT '',
  cod_anp int(6) NOT NULL DEFAULT 0,
  anp_mixgn decimal(10,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (es1_cod)
);
ALTER TABLE es1p
  ADD COLUMN IF NOT EXISTS es1_cod bigint NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_codbarra varchar(14) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_compl varchar(120) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cod_anp int(6) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS anp_mixgn decimal(10,4) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS es1a (
  es1_codbarra varchar(14) NOT NULL DEFAULT '',
  es1_cod bigint NOT NULL DEFAULT 0,
  gtin int(1) NOT NULL DEFAULT 0,
  es1_qtvenda decimal(10,3) NULL DEFAULT NULL,
  es1_descembalagem varchar(60) NULL DEFAULT NULL,
  PRIMARY KEY (es1_codbarra)
);
ALTER TABLE es1a
  ADD COLUMN IF NOT EXISTS es1_codbarra varchar(14) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_cod bigint NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS gtin int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_qtvenda decimal(10,3) NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS es1_descembalagem varchar(60) NULL DEFAULT NULL;

CREATE TABLE IF NOT EXISTS icms (
  codigo int(4) NOT NULL DEFAULT 0,
  codpdv varchar(4) NOT NULL DEFAULT '',
  valor decimal(10,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo)
);
ALTER TABLE icms
  ADD COLUMN IF NOT EXISTS codigo int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS codpdv varchar(4) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS valor decimal(10,2) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS st_piscofins (
  tab_cod int(4) NOT NULL DEFAULT 0,
  tab_desc varchar(60) NOT NULL DEFAULT '',
  tab_valor decimal(10,4) NOT NULL DEFAULT 0,
  tab_cofins decimal(10,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (tab_cod)
);
ALTER TABLE st_piscofins
  ADD COLUMN IF NOT EXISTS tab_cod int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS tab_desc varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS tab_valor decimal(10,4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS tab_cofins decimal(10,4) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS st_anp (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(20) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);

CREATE TABLE IF NOT EXISTS st_anp_nfe (
  codigo varchar(20) NOT NULL DEFAULT '',
  descricao varchar(120) NOT NULL DEFAULT '',
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS logcancel (
  empresa int(4) NOT NULL DEFAULT 0,
  data date NULL DEFAULT NULL,
  caixa varchar(3) NOT NULL DEFAULT '',
  cupom varchar(6) NOT NULL DEFAULT '',
  item varchar(3) NOT NULL DEFAULT '',
  tipo int(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS finalizadoras (
  codigo int(4) NOT NULL DEFAULT 0,
  descricao varchar(60) NOT NULL DEFAULT '',
  indpag int(1) NOT NULL DEFAULT 0,
  codMPSATNFCe varchar(2) NOT NULL DEFAULT '01',
  descricao_meio_pagamento varchar(60) NULL DEFAULT NULL,
  PRIMARY KEY (codigo)
);
