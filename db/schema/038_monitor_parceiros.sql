-- MideZo / ZenriVan: what the MercaFacil and Scanntech jobs read beyond the earlier files.
-- Unit of sale of each barcode (MercaFacil products, job 89) and whether the barcode is active
-- (Scanntech stock, job 115: barcodes and packagings).
ALTER TABLE es1a
  ADD COLUMN IF NOT EXISTS es1_umvenda varchar(6) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1a_ativo smallint(1) NOT NULL DEFAULT 1;
-- Registration date (MercaFacil changed products, job 89) and last sale date (Scanntech stock,
-- job 115) of a product in a store.
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_dtcad date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS es1_ultvenda date NULL DEFAULT NULL;
-- Stock rooms (Scanntech stock, job 115: deposits).
CREATE TABLE IF NOT EXISTS st_almoxarifado (
  tab_cod int(11) NOT NULL DEFAULT 0,
  tab_desc varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);
-- Promotion applied to each sold item of a receipt (Scanntech sales and promotion closings,
-- jobs 21 and 22).
CREATE TABLE IF NOT EXISTS promocao_venda (
  empresa int(11) NOT NULL DEFAULT 0,
  cupom varchar(6) NOT NULL DEFAULT '',
  data date NOT NULL,
  caixa varchar(3) NOT NULL DEFAULT '',
  item int(11) NOT NULL DEFAULT 0,
  es1_cod bigint(20) NOT NULL DEFAULT 0,
  codigo int(11) NOT NULL DEFAULT 0,
  quant decimal(15,3) NOT NULL DEFAULT 0,
  tipo smallint(1) NOT NULL DEFAULT 0,
  KEY (empresa, cupom, data, caixa, item)
);
-- Scanntech regional prices (job 140): the partner's routes by entity and operation, the
-- market's stores, their prices and the run's log.
CREATE TABLE IF NOT EXISTS scanntech_urls (
  entidade_integracao int(11) NOT NULL DEFAULT 0,
  operacao int(11) NOT NULL DEFAULT 0,
  url varchar(255) NOT NULL DEFAULT '',
  PRIMARY KEY (entidade_integracao, operacao)
);
CREATE TABLE IF NOT EXISTS scanntech_regiao_lojas (
  id int(10) NOT NULL AUTO_INCREMENT,
  market_id varchar(50) NOT NULL DEFAULT '',
  emp_cod bigint(20) NOT NULL DEFAULT 0,
  company_id bigint(20) NOT NULL DEFAULT 0,
  store_id bigint(20) NOT NULL DEFAULT 0,
  gid varchar(100) NULL DEFAULT NULL,
  tin varchar(20) NULL DEFAULT NULL,
  PRIMARY KEY (id, market_id)
);
CREATE TABLE IF NOT EXISTS scanntech_precos_regiao (
  id_regiao_loja int(10) NOT NULL DEFAULT 0,
  barcode varchar(20) NOT NULL DEFAULT '',
  description varchar(255) NOT NULL DEFAULT '',
  price_avg decimal(15,4) NOT NULL DEFAULT 0,
  price_median decimal(15,4) NOT NULL DEFAULT 0,
  price_min decimal(15,4) NOT NULL DEFAULT 0,
  price_max decimal(15,4) NOT NULL DEFAULT 0,
  price_mode decimal(15,4) NOT NULL DEFAULT 0,
  quantity_avg decimal(15,4) NOT NULL DEFAULT 0,
  data_processamento datetime NULL DEFAULT NULL,
  PRIMARY KEY (id_regiao_loja, barcode)
);
CREATE TABLE IF NOT EXISTS scanntech_preco_regiao_log (
  id int(10) NOT NULL AUTO_INCREMENT,
  descricao_tarefa varchar(500) NOT NULL DEFAULT '',
  data_hora_tarefa datetime NULL DEFAULT NULL,
  PRIMARY KEY (id)
);
