-- MideZo monitor, integration jobs (Site Mercado, SGWeb, Scudra, Scanntech, Kaizen, Cartaz...):
-- the ERP and queue tables they read, as the jobs read them. Loaded after 016_monitor.sql.

-- Site Mercado (ExportarProdutos): product queue and the product's classification tables.
CREATE TABLE IF NOT EXISTS integracao_sitemercado_produtointegracao (
  id INT(11) NOT NULL AUTO_INCREMENT,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  es1_empresa INT(11) NOT NULL DEFAULT 0,
  possui_erro SMALLINT(1) NOT NULL DEFAULT 0,
  mensagem_erro TEXT NULL,
  data_hora_erro DATETIME NULL,
  http_codigo_retorno INT(11) NULL,
  uri_erro VARCHAR(500) NULL,
  verbo_http_erro VARCHAR(10) NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS st_familia (tab_cod INT(11) NOT NULL, tab_desc VARCHAR(60) NOT NULL DEFAULT '', PRIMARY KEY (tab_cod));
CREATE TABLE IF NOT EXISTS st_departamento (tab_cod INT(11) NOT NULL, tab_desc VARCHAR(60) NOT NULL DEFAULT '', PRIMARY KEY (tab_cod));
CREATE TABLE IF NOT EXISTS st_secao (tab_cod INT(11) NOT NULL, tab_desc VARCHAR(60) NOT NULL DEFAULT '', PRIMARY KEY (tab_cod));

ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_lojavirtual SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_familia INT(11) NOT NULL DEFAULT 0;
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_departamento INT(11) NOT NULL DEFAULT 0;
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_secao INT(11) NOT NULL DEFAULT 0;

-- Promotional prices by product and branch.
CREATE TABLE IF NOT EXISTS es1b (
  id INT(11) NOT NULL AUTO_INCREMENT,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  es1_empresa INT(11) NOT NULL DEFAULT 0,
  cod_finalizadora INT(11) NOT NULL DEFAULT 0,
  es1_dtini DATE NULL,
  es1_dtfim DATE NULL,
  tipo SMALLINT(1) NOT NULL DEFAULT 0,
  es1b_ativo SMALLINT(1) NOT NULL DEFAULT 1,
  es1_valor DECIMAL(15,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);

-- Cartaz (IntegracaoCartaz, DS): posters waiting to be sent (status 0) and their items.
CREATE TABLE IF NOT EXISTS integracao_cartaz (
  id INT(11) NOT NULL,
  filial INT(11) NOT NULL DEFAULT 0,
  titulo VARCHAR(100) NOT NULL DEFAULT '',
  tipo_cartaz INT(11) NOT NULL DEFAULT 0,
  status INT(11) NOT NULL DEFAULT 0,
  data_integracao DATETIME NULL,
  usuario_cadastro INT(11) NOT NULL DEFAULT 0,
  data_cadastro DATETIME NULL,
  usuario_alteracao INT(11) NOT NULL DEFAULT 0,
  data_alteracao DATETIME NULL,
  url VARCHAR(500) NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS integracao_cartaz_itens (
  id INT(11) NOT NULL,
  id_cod_integracao BIGINT NOT NULL DEFAULT 0,
  filial INT(11) NOT NULL DEFAULT 0,
  cod_produto BIGINT NOT NULL DEFAULT 0,
  cod_barra VARCHAR(14) NOT NULL DEFAULT '',
  descricao_produto VARCHAR(100) NOT NULL DEFAULT '',
  valor DECIMAL(15,2) NOT NULL DEFAULT 0,
  valor_promocional DECIMAL(15,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);

-- Scanntech: the account (one row), the stores mapped to Scanntech locations, and the PDV
-- version the requests carry (cadecf_dados.ver_pdvdll).
CREATE TABLE IF NOT EXISTS scanntech_config (
  codigo_empresa INT(11) NOT NULL DEFAULT 0,
  usuario VARCHAR(100) NOT NULL DEFAULT '',
  senha VARCHAR(100) NOT NULL DEFAULT '',
  usuario_stock VARCHAR(100) NOT NULL DEFAULT '',
  senha_stock VARCHAR(100) NOT NULL DEFAULT '',
  base_url VARCHAR(255) NOT NULL DEFAULT '',
  versao_api VARCHAR(4) NULL DEFAULT 'v2.0',
  time_out INT NULL DEFAULT 120,
  quantidade_vendas INT NULL DEFAULT 3000,
  quantidade_tentativas_vendas INT NULL DEFAULT 60,
  limite_dias_envio INT NOT NULL DEFAULT 60,
  estoque_habilitado SMALLINT(1) NOT NULL DEFAULT 0,
  api_precos_habilitado SMALLINT(1) NOT NULL DEFAULT 0,
  versaopdv VARCHAR(20) NOT NULL DEFAULT '',
  log_envio SMALLINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS scanntech_locais (
  emp_codigo INT(5) NOT NULL,
  codigo_local_scanntech INT(5) NOT NULL,
  ativo SMALLINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (emp_codigo)
);

CREATE TABLE IF NOT EXISTS cadecf_dados (
  id INT(11) NOT NULL AUTO_INCREMENT,
  ver_pdvdll VARCHAR(15) NOT NULL DEFAULT '',
  PRIMARY KEY (id)
);
-- The versions each PDV reports (api/EnviaVersaoSelf): one row per store, till and day.
ALTER TABLE cadecf_dados
  ADD COLUMN IF NOT EXISTS num_loja INT(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS num_ecf INT(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS dt_atualizacao DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ver_driverdll VARCHAR(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS dt_driverdll DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ver_linxtefdll VARCHAR(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS dt_linxtefdll DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ver_nfcedll VARCHAR(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS dt_nfcedll DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ver_clisitefdll VARCHAR(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS dt_clisitefdll DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ver_self VARCHAR(15) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS dt_selfdll DATE NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS ultrv VARCHAR(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ultxml VARCHAR(100) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ver_layout VARCHAR(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS ver_firmware VARCHAR(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS num_serie VARCHAR(30) NOT NULL DEFAULT '';

-- SGWeb (cotação web, central de negócios, parceiros, E-Promo): the login row (one), the
-- purchase quotations and the suppliers' quoted prices.
CREATE TABLE IF NOT EXISTS login_sgweb (
  url_base VARCHAR(255) NOT NULL DEFAULT '',
  usuario VARCHAR(100) NOT NULL DEFAULT '',
  senha VARCHAR(100) NOT NULL DEFAULT '',
  usa_epromo INT(1) NOT NULL DEFAULT 0,
  usa_cotacao_web INT(1) NOT NULL DEFAULT 0,
  usa_central_de_negocios INT(1) NOT NULL DEFAULT 0,
  usa_cadastro_parceiros INT(1) NOT NULL DEFAULT 0,
  dias_atualiza_preco SMALLINT(2) NOT NULL DEFAULT 7
);

CREATE TABLE IF NOT EXISTS cotacao (
  ctc_cod INT(11) NOT NULL,
  ctc_empresa INT(11) NOT NULL DEFAULT 1,
  ctc_dtfim DATE NULL,
  status SMALLINT(1) NOT NULL DEFAULT 0,
  integrada SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (ctc_cod, ctc_empresa)
);

CREATE TABLE IF NOT EXISTS cotacao_forn (
  ctc_cod INT(11) NOT NULL,
  ctc_empresa INT(11) NOT NULL DEFAULT 1,
  cg2_cod INT(11) NOT NULL DEFAULT 0,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  ctc_preco DECIMAL(15,4) NOT NULL DEFAULT 0,
  ctc_qemb DECIMAL(15,3) NOT NULL DEFAULT 0,
  acrescimo DECIMAL(15,4) NOT NULL DEFAULT 0,
  observacao VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (ctc_cod, ctc_empresa, cg2_cod, es1_cod)
);

ALTER TABLE cg2 ADD COLUMN IF NOT EXISTS cg2_acrescimocotacao DECIMAL(7,2) NOT NULL DEFAULT 0;

-- Kaizen: inventory counts received from the collectors (status 0 waiting), turned into
-- inventory rows (es7).
CREATE TABLE IF NOT EXISTS kaizen_inventario (
  id INT(11) NOT NULL AUTO_INCREMENT,
  cod_inventario INT(11) NOT NULL DEFAULT 0,
  cod_empresa INT(11) NOT NULL DEFAULT 0,
  data_inventario DATETIME NULL,
  codigo_barra VARCHAR(14) NOT NULL DEFAULT '',
  qtde DECIMAL(15,3) NOT NULL DEFAULT 0,
  tipo_inventario INT(11) NOT NULL DEFAULT 0,
  cod_tipo INT(11) NOT NULL DEFAULT 0,
  us_cod INT(11) NOT NULL DEFAULT 0,
  status SMALLINT(1) NOT NULL DEFAULT 0,
  data_processamento DATETIME NULL,
  cod_inventario_sg INT(11) NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS es7 (
  es7_num INT(11) NOT NULL,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  es1_alx INT(11) NOT NULL DEFAULT 0,
  es7_data DATETIME NULL,
  es7_empresa INT(11) NOT NULL DEFAULT 1,
  es1_um VARCHAR(6) NOT NULL DEFAULT '',
  es7_doc VARCHAR(20) NOT NULL DEFAULT '',
  es1_prunit DECIMAL(15,4) NOT NULL DEFAULT 0,
  es7_qfisico DECIMAL(15,3) NOT NULL DEFAULT 0,
  es7_qatual DECIMAL(15,3) NOT NULL DEFAULT 0,
  es7_ciac VARCHAR(20) NOT NULL DEFAULT '',
  es7_status SMALLINT(1) NOT NULL DEFAULT 0,
  es1_prcusto DECIMAL(15,4) NOT NULL DEFAULT 0,
  es1_prcompra DECIMAL(15,4) NOT NULL DEFAULT 0,
  es2_qatu DECIMAL(15,3) NOT NULL DEFAULT 0,
  es7_tipo SMALLINT(1) NOT NULL DEFAULT 0,
  es7_codaux INT(11) NOT NULL DEFAULT 0,
  es7_tipopreco SMALLINT(1) NOT NULL DEFAULT 0,
  es7_pagina INT(11) NOT NULL DEFAULT 0,
  es1_tributacao INT(11) NOT NULL DEFAULT 0,
  es7_atualizou_estoque SMALLINT(1) NOT NULL DEFAULT 0,
  es1_csticms VARCHAR(3) NOT NULL DEFAULT '',
  es7_total DECIMAL(15,4) NOT NULL DEFAULT 0,
  wms_area_armazemamento INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (es7_num)
);

-- Promotions (Scanntech downloads them; LeCupon sends the premium ones) and their items.
CREATE TABLE IF NOT EXISTS promocao (
  codigo INT(11) NOT NULL,
  empresa INT(11) NOT NULL DEFAULT 1,
  PRIMARY KEY (codigo, empresa)
);
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS data DATE NULL;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS descricao VARCHAR(255) NOT NULL DEFAULT '';
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS data_inicio DATE NULL;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS data_final DATE NULL;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS tipo SMALLINT(2) NOT NULL DEFAULT 0;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS premium SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS scanntech_tipo VARCHAR(50) NOT NULL DEFAULT '0';
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS qtde_max DECIMAL(15,3) NOT NULL DEFAULT 0;
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS id_promocao_scanntech INT(11) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS promocao_itens (
  id INT(11) NOT NULL AUTO_INCREMENT,
  codigo INT(11) NOT NULL DEFAULT 0,
  empresa INT(11) NOT NULL DEFAULT 1,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS es1_codbarra VARCHAR(14) NOT NULL DEFAULT '';
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS quantidade DECIMAL(15,3) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS qtdmax DECIMAL(15,3) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS valorcombo DECIMAL(15,2) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS valor DECIMAL(15,2) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS premio VARCHAR(50) NOT NULL DEFAULT '';
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS controle VARCHAR(50) NOT NULL DEFAULT '';
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS desconto DECIMAL(15,2) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS desconto_tipo SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS desc_premium DECIMAL(15,2) NOT NULL DEFAULT 0;
ALTER TABLE promocao_itens ADD COLUMN IF NOT EXISTS es1_prvarejo DECIMAL(15,2) NOT NULL DEFAULT 0;

ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_descetiqueta VARCHAR(40) NOT NULL DEFAULT '';

-- WMS Quebec: the product triggers the monitor's migration creates (tg_es1p_*) read these.
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_linhaprod VARCHAR(50) NOT NULL DEFAULT '';
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_composto SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_referencia VARCHAR(30) NOT NULL DEFAULT '';

-- Antecipe Hoje: the partner's status of each receivable offered for advance (processado 0
-- waiting) and the receivables (fn2) it blocks, releases or splits.
CREATE TABLE IF NOT EXISTS antecipehoje_status_antecipacao (
  id INT(11) NOT NULL AUTO_INCREMENT,
  numero_titulo INT(11) NOT NULL DEFAULT 0,
  numero_documento VARCHAR(30) NOT NULL DEFAULT '',
  filial INT(11) NOT NULL DEFAULT 0,
  status VARCHAR(20) NOT NULL DEFAULT '',
  motivo_rejeicao VARCHAR(255) NULL,
  id_antecipacao VARCHAR(50) NULL,
  codigo_banco INT(11) NOT NULL DEFAULT 0,
  processado SMALLINT(1) NOT NULL DEFAULT 0,
  numero_novo_titulo INT(11) NULL,
  data_sincronizacao DATETIME NULL,
  data_processamento DATETIME NULL,
  PRIMARY KEY (id)
);

CREATE TABLE IF NOT EXISTS fn2 (
  fn2_num INT(11) NOT NULL,
  fn2_empresa INT(11) NOT NULL DEFAULT 1,
  PRIMARY KEY (fn2_num, fn2_empresa)
);
ALTER TABLE fn2 ADD COLUMN IF NOT EXISTS fn2_controle SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE fn2 ADD COLUMN IF NOT EXISTS fn2_bloqueado_antecipacao SMALLINT(1) NOT NULL DEFAULT 0;

-- Kaizen goods receipt: received invoices (status 0 waiting) flag their entry invoice (cmd) as
-- pending receipt.
CREATE TABLE IF NOT EXISTS kaizen_recebimento_mercadoria (
  cod_recebimento INT(11) NOT NULL AUTO_INCREMENT,
  cod_empresa INT(11) NOT NULL DEFAULT 0,
  nota_numero INT(11) NOT NULL DEFAULT 0,
  nota_serie VARCHAR(3) NOT NULL DEFAULT '',
  nota_modelo VARCHAR(2) NOT NULL DEFAULT '',
  nota_empresa INT(11) NOT NULL DEFAULT 0,
  fornecedor INT(11) NOT NULL DEFAULT 0,
  data_emissao DATETIME NULL,
  us_cod INT(11) NOT NULL DEFAULT 0,
  status SMALLINT(1) NOT NULL DEFAULT 0,
  data_processamento DATETIME NULL,
  PRIMARY KEY (cod_recebimento)
);

CREATE TABLE IF NOT EXISTS cmd (
  cmd_num INT(11) NOT NULL,
  cmd_serie VARCHAR(3) NOT NULL DEFAULT '',
  cmd_modelo VARCHAR(2) NOT NULL DEFAULT '',
  cmd_empresa INT(11) NOT NULL DEFAULT 1,
  cg2_cod INT(11) NOT NULL DEFAULT 0,
  cmd_emissao DATETIME NOT NULL,
  PRIMARY KEY (cmd_num, cmd_serie, cmd_modelo, cmd_empresa, cg2_cod, cmd_emissao)
);
ALTER TABLE cmd ADD COLUMN IF NOT EXISTS cmd_pendentereceb SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE cmd ADD COLUMN IF NOT EXISTS cmd_tipo INT(11) NOT NULL DEFAULT 0;
ALTER TABLE cmd ADD COLUMN IF NOT EXISTS cmd_controle SMALLINT(1) NOT NULL DEFAULT 0;

-- Delivery apps (iPão 0, SuperOn 1) enabled for the store.
CREATE TABLE IF NOT EXISTS integracao_delivery (
  codigo_aplicativo SMALLINT(2) NOT NULL,
  ativo SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo_aplicativo)
);
