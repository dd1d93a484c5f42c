-- MideZo: tables and columns the SGWeb purchasing jobs (quotations 48-50, business centre
-- 52-54, partners 94) and the customer block job 10 read and write.

-- Quotation queue (filled by the ERP): one row per quotation, supplier, item, order or status
-- change sent to SGWeb; a failed call keeps its error (Erro.Registrar). data_hora_integracao and
-- mensagem_erro are read as text.
CREATE TABLE IF NOT EXISTS cotacao_sgweb (
  id int(11) NOT NULL AUTO_INCREMENT,
  entidade varchar(30) NOT NULL DEFAULT '',
  cotacao_codigo int(11) NOT NULL DEFAULT 0,
  cotacao_empresa int(11) NOT NULL DEFAULT 0,
  json longtext NOT NULL,
  operacao smallint(1) NOT NULL DEFAULT 0,
  data_hora_integracao varchar(19) NOT NULL DEFAULT '',
  possui_erro smallint(1) NOT NULL DEFAULT 0,
  mensagem_erro text NOT NULL,
  data_hora_erro datetime NULL DEFAULT NULL,
  http_codigo_retorno int(11) NOT NULL DEFAULT 0,
  uri_erro varchar(255) NOT NULL DEFAULT '',
  verbo_http_erro varchar(10) NOT NULL DEFAULT '',
  PRIMARY KEY (id),
  KEY idx_cotacao (cotacao_codigo, cotacao_empresa)
);

-- The quotation's items and suppliers are marked integrated (3) once SGWeb took them.
CREATE TABLE IF NOT EXISTS cotacao_es1 (
  ctc_cod int(11) NOT NULL DEFAULT 0,
  ctc_empresa int(11) NOT NULL DEFAULT 0,
  es1_cod bigint NOT NULL DEFAULT 0,
  ctc_empresa2 int(11) NOT NULL DEFAULT 0,
  integrada smallint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (ctc_cod, ctc_empresa, es1_cod, ctc_empresa2)
);
ALTER TABLE cotacao_forn ADD COLUMN IF NOT EXISTS integrada smallint(1) NOT NULL DEFAULT 0;

-- Business centre queue (filled by the ERP): central, associates, items and status changes.
CREATE TABLE IF NOT EXISTS centralnegocios_sgweb (
  id int(11) NOT NULL AUTO_INCREMENT,
  entidade varchar(30) NOT NULL DEFAULT '',
  central_negocios_codigo int(11) NOT NULL DEFAULT 0,
  json longtext NOT NULL,
  operacao smallint(1) NOT NULL DEFAULT 0,
  data_hora_integracao datetime NULL DEFAULT NULL,
  possui_erro smallint(1) NOT NULL DEFAULT 0,
  mensagem_erro text NOT NULL,
  data_hora_erro datetime NULL DEFAULT NULL,
  http_codigo_retorno int(11) NOT NULL DEFAULT 0,
  uri_erro varchar(255) NOT NULL DEFAULT '',
  verbo_http_erro varchar(10) NOT NULL DEFAULT '',
  PRIMARY KEY (id),
  KEY idx_central (central_negocios_codigo)
);

-- The ERP's business centres, their associates, items, the items' payment conditions by quantity
-- range and the quantities the associates ask for.
CREATE TABLE IF NOT EXISTS centralnegocios (
  cen_codigo int(11) NOT NULL DEFAULT 0,
  integrada smallint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cen_codigo)
);
CREATE TABLE IF NOT EXISTS centralnegocios_clienteacao (
  cen_codigo int(11) NOT NULL DEFAULT 0,
  cg1_cod bigint NOT NULL DEFAULT 0,
  integrada smallint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cen_codigo, cg1_cod)
);
CREATE TABLE IF NOT EXISTS centralnegocios_itens (
  cen_codigo int(11) NOT NULL DEFAULT 0,
  es1_cod int(11) NOT NULL DEFAULT 0,
  cen_frete decimal(16,4) NOT NULL DEFAULT 0,
  cen_prcompra decimal(16,4) NOT NULL DEFAULT 0,
  cen_convun decimal(16,4) NOT NULL DEFAULT 0,
  cen_direto int(3) NOT NULL DEFAULT 0,
  integrada smallint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cen_codigo, es1_cod)
);
CREATE TABLE IF NOT EXISTS centralnegocios_itens_pgto (
  cen_codigo int(11) NOT NULL DEFAULT 0,
  es1_cod int(11) NOT NULL DEFAULT 0,
  cen_item int(11) NOT NULL DEFAULT 0,
  cen_qtdmin decimal(16,4) NOT NULL DEFAULT 0,
  cen_qtdmax decimal(16,4) NOT NULL DEFAULT 0,
  cen_pr_unit decimal(16,4) NOT NULL DEFAULT 0,
  cen_pr_emb decimal(16,4) NOT NULL DEFAULT 0,
  cen_prnegociado decimal(16,4) NOT NULL DEFAULT 0,
  fn4_cod int(11) NOT NULL DEFAULT 0,
  integrada smallint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cen_codigo, es1_cod, cen_item)
);
CREATE TABLE IF NOT EXISTS centralnegocios_quant (
  cen_codigo int(11) NOT NULL DEFAULT 0,
  cg1_cod bigint NOT NULL DEFAULT 0,
  es1_cod int(11) NOT NULL DEFAULT 0,
  cen_quant2 decimal(16,4) NOT NULL DEFAULT 0,
  cen_quant decimal(16,4) NOT NULL DEFAULT 0,
  cen_retirada smallint(1) NOT NULL DEFAULT 0,
  cen_frete decimal(16,4) NOT NULL DEFAULT 0,
  cen_valor decimal(16,4) NOT NULL DEFAULT 0,
  cen_valortotal2 decimal(16,4) NOT NULL DEFAULT 0,
  cen_valortotal decimal(16,4) NOT NULL DEFAULT 0,
  cen_status smallint(1) NOT NULL DEFAULT 0,
  fn4_cod int(11) NOT NULL DEFAULT 0,
  pv2_quant decimal(16,4) NOT NULL DEFAULT 0,
  item_fn4 int(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (cen_codigo, cg1_cod, es1_cod, item_fn4)
);

-- Partners (94): the customers', suppliers' and their contacts' columns the job gathers into its
-- work table, and the customers ('C') and suppliers ('F') the ERP asks to send first, marked
-- integrated once sent.
ALTER TABLE cg1
  ADD COLUMN IF NOT EXISTS cg2_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_fantasia varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg1_fone varchar(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg1_data datetime NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS cg1_ativo2 smallint(1) NOT NULL DEFAULT 1;
ALTER TABLE cg2
  ADD COLUMN IF NOT EXISTS cg2_tipopessoa varchar(1) NOT NULL DEFAULT 'J',
  ADD COLUMN IF NOT EXISTS cg2_cpf varchar(14) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg2_fantasia varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg2_fone varchar(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg2_data datetime NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS cg2_ativo smallint(1) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS cg1_tel (
  cg1_chave int(10) NOT NULL AUTO_INCREMENT,
  cg1_cod bigint NOT NULL DEFAULT 0,
  cg1_contato varchar(50) NOT NULL DEFAULT '',
  cg1_fone varchar(15) NOT NULL DEFAULT '',
  cg1_dtnasc date NULL DEFAULT NULL,
  cg1tel_tipopessoa varchar(1) NOT NULL DEFAULT 'F',
  cg1_cpf varchar(14) NOT NULL DEFAULT '',
  cg1tel_cgc varchar(20) NOT NULL DEFAULT '',
  PRIMARY KEY (cg1_chave),
  KEY idx_cliente (cg1_cod)
);
CREATE TABLE IF NOT EXISTS cg2_tel (
  cg2_chave int(10) NOT NULL AUTO_INCREMENT,
  cg2_cod int(11) NOT NULL DEFAULT 0,
  cg2_contato varchar(50) NOT NULL DEFAULT '',
  cg2_fone varchar(15) NOT NULL DEFAULT '',
  cg2tel_tipopessoa varchar(1) NOT NULL DEFAULT 'F',
  cg2_cpf varchar(14) NOT NULL DEFAULT '',
  cg2tel_cgc varchar(20) NOT NULL DEFAULT '',
  PRIMARY KEY (cg2_chave),
  KEY idx_fornecedor (cg2_cod)
);
CREATE TABLE IF NOT EXISTS sgwebprioridades (
  codclientefornec bigint NOT NULL DEFAULT 0,
  tipoclientefornec char(1) NOT NULL DEFAULT '',
  integrado smallint(1) NOT NULL DEFAULT 0,
  KEY idx_prioridade (codclientefornec, tipoclientefornec)
);

-- Customers without purchases (10): the customer's last purchase date.
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_ultcompra date NULL DEFAULT NULL;
