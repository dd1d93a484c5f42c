-- MideZo monitor, the remaining integration groups (Kaizen transfer/loss and shipment
-- differences, ...): the tables their jobs read and write.

-- Stock transfer/loss header and items (written by TransferenciaPerdaService).
CREATE TABLE IF NOT EXISTS transfprod (
  codigo INT(11) NOT NULL,
  codempresa INT(11) NOT NULL DEFAULT 0,
  codusu INT(11) NOT NULL DEFAULT 0,
  ccusto INT(11) NOT NULL DEFAULT 0,
  codmotivo INT(11) NOT NULL DEFAULT 0,
  data DATE NULL,
  total DECIMAL(15,2) NOT NULL DEFAULT 0,
  data_digit DATE NULL,
  fnb_cod VARCHAR(20) NULL,
  obs VARCHAR(255) NULL,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS itemtransf (
  codigo INT(11) NOT NULL,
  codtransf INT(11) NOT NULL DEFAULT 0,
  codempresa INT(11) NOT NULL DEFAULT 0,
  codprod BIGINT NOT NULL DEFAULT 0,
  qtde DECIMAL(15,3) NOT NULL DEFAULT 0,
  prunit DECIMAL(15,4) NOT NULL DEFAULT 0,
  atuestoque SMALLINT(1) NOT NULL DEFAULT 0,
  reserva_estoque SMALLINT(1) NOT NULL DEFAULT 0,
  prcompra DECIMAL(15,4) NOT NULL DEFAULT 0,
  prcusto DECIMAL(15,4) NOT NULL DEFAULT 0,
  qatu DECIMAL(15,3) NOT NULL DEFAULT 0,
  us_cod INT(11) NOT NULL DEFAULT 0,
  codmotivo INT(11) NOT NULL DEFAULT 0,
  cg9_cod INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS st_motivotransf (
  tab_cod INT(11) NOT NULL,
  tab_desc VARCHAR(60) NOT NULL DEFAULT '',
  comporgiro SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (tab_cod)
);

-- Kaizen: transfers/losses and shipment differences from the collectors (status 0 waiting).
CREATE TABLE IF NOT EXISTS kaizen_transferencia_perda (
  codigo INT(11) NOT NULL,
  cod_transferencia INT(11) NOT NULL DEFAULT 0,
  cod_empresa INT(11) NOT NULL DEFAULT 0,
  codigo_barra VARCHAR(14) NOT NULL DEFAULT '',
  qtde DECIMAL(15,3) NOT NULL DEFAULT 0,
  data_transferencia DATETIME NULL,
  cod_motivo INT(11) NOT NULL DEFAULT 0,
  us_cod INT(11) NOT NULL DEFAULT 0,
  cc_cod INT(11) NOT NULL DEFAULT 0,
  status SMALLINT(1) NOT NULL DEFAULT 0,
  data_processamento DATETIME NULL,
  cod_transfprod INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS kaizen_diferenca_expedicao (
  codigo INT(11) NOT NULL,
  expedicao_numero INT(11) NOT NULL DEFAULT 0,
  expedicao_empresa INT(11) NOT NULL DEFAULT 0,
  codigo_barra VARCHAR(14) NOT NULL DEFAULT '',
  cod_motivo INT(11) NOT NULL DEFAULT 0,
  qtde DECIMAL(15,3) NOT NULL DEFAULT 0,
  data_lancamento DATETIME NULL,
  us_cod INT(11) NOT NULL DEFAULT 0,
  cc_cod INT(11) NOT NULL DEFAULT 0,
  status SMALLINT(1) NOT NULL DEFAULT 0,
  data_processamento DATETIME NULL,
  cod_pedido_residual INT(11) NOT NULL DEFAULT 0,
  cod_transfprod INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS kaizen_expedicao (
  cod_expedicao INT(11) NOT NULL,
  cod_empresa INT(11) NOT NULL DEFAULT 0,
  pedido_numero INT(11) NOT NULL DEFAULT 0,
  pedido_empresa INT(11) NOT NULL DEFAULT 0,
  finalizado SMALLINT(1) NOT NULL DEFAULT 0,
  us_cod INT(11) NOT NULL DEFAULT 0,
  excluido SMALLINT(1) NOT NULL DEFAULT 0,
  data_processamento DATETIME NULL,
  PRIMARY KEY (cod_expedicao, cod_empresa, pedido_numero)
);

-- VipCommerce API: the web shop's merchandise tree, units and product sheet, read by the
-- export job (what was sent is kept in the *_enviados_api_vipcommerce tables the job creates).
CREATE TABLE IF NOT EXISTS st_departamento_web (
  codigo INT(11) NOT NULL,
  descricao VARCHAR(50) NOT NULL DEFAULT '',
  ativo SMALLINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS st_secao_web (
  codigo INT(11) NOT NULL,
  descricao VARCHAR(50) NOT NULL DEFAULT '',
  ativo SMALLINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS st_categoria_web (
  codigo INT(11) NOT NULL,
  descricao VARCHAR(50) NOT NULL DEFAULT '',
  ativo SMALLINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (codigo)
);

CREATE TABLE IF NOT EXISTS st_um (
  tab_cod VARCHAR(2) NOT NULL,
  tab_desc VARCHAR(50) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);

CREATE TABLE IF NOT EXISTS es1_web (
  es1_cod BIGINT NOT NULL,
  es1_empresa INT(11) NOT NULL DEFAULT 0,
  descricao VARCHAR(120) NOT NULL DEFAULT '',
  inf TEXT NULL,
  situacao SMALLINT(1) NOT NULL DEFAULT 1,
  qtd_dias INT(11) NULL,
  dt_alt DATE NULL,
  hr_alt TIME NULL,
  codigo_sec INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (es1_cod, es1_empresa)
);

ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_observacao VARCHAR(255) NOT NULL DEFAULT '';
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_pesavel SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_pesol DECIMAL(15,3) NOT NULL DEFAULT 0;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_pesob DECIMAL(15,3) NOT NULL DEFAULT 0;
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_convun DECIMAL(15,3) NULL;

-- Supplier order XML import (CCB): buyers, payment terms and the purchase order fields it writes.
CREATE TABLE IF NOT EXISTS cg9 (
  cg9_cod INT(11) NOT NULL,
  cg9_nome VARCHAR(60) NOT NULL DEFAULT '',
  cg9_ativo SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cg9_cod)
);

ALTER TABLE fn4 ADD COLUMN IF NOT EXISTS fn4_cond VARCHAR(60) NOT NULL DEFAULT '';
ALTER TABLE fn4 ADD COLUMN IF NOT EXISTS fn4_ativo SMALLINT(1) NOT NULL DEFAULT 1;
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_sazonal SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_desconto DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_controle INT(11) NOT NULL DEFAULT 0;
ALTER TABLE cm11 ADD COLUMN IF NOT EXISTS cm11_usuarioinclusao INT(11) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_um VARCHAR(2) NOT NULL DEFAULT '';
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_umcompra VARCHAR(2) NOT NULL DEFAULT '';
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_emb DECIMAL(16,3) NOT NULL DEFAULT 1;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_vldesc1 DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_desconto DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_margem DECIMAL(16,4) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_prvarejo DECIMAL(16,4) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_ipi DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_bonificado SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_vrsubsidio DECIMAL(16,4) NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cm11_prcomprasubsidio DECIMAL(16,4) NOT NULL DEFAULT 0;

-- Shipment differences over sales orders (ExpedicaoDiferencaService, Kaizen motives 5 to 7):
-- the order fields it reads and rewrites, and the remainder order it opens.
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_reservado SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_frete DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_seguro DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_despesas DECIMAL(16,2) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS cgv_cod INT(11) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_tipopr INT(11) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_liberacao INT(11) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_horaentrega DATETIME NULL;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_tiporequisicaopedido INT(11) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS pv2 (
  pv1_cod INT(11) NOT NULL,
  pv1_empresa INT(11) NOT NULL DEFAULT 0,
  pv2_nitem INT(11) NOT NULL DEFAULT 0,
  pv1_data DATE NULL,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  pv2_vunit DECIMAL(16,4) NOT NULL DEFAULT 0,
  pv2_quant DECIMAL(16,3) NOT NULL DEFAULT 0,
  pv2_desconto DECIMAL(16,4) NOT NULL DEFAULT 0,
  pv2_acrescimo DECIMAL(16,4) NOT NULL DEFAULT 0,
  pv2_totitem DECIMAL(16,2) NOT NULL DEFAULT 0,
  fa7_num INT(11) NOT NULL DEFAULT 0,
  pv2_um VARCHAR(2) NOT NULL DEFAULT '',
  es1_codbarra VARCHAR(14) NOT NULL DEFAULT '',
  cg1_cod INT(11) NOT NULL DEFAULT 0,
  pv2_ngl DECIMAL(16,3) NOT NULL DEFAULT 0,
  pv2_cancelado SMALLINT(1) NOT NULL DEFAULT 0,
  es1_qembv DECIMAL(16,3) NOT NULL DEFAULT 1,
  es1_prcusto DECIMAL(16,4) NOT NULL DEFAULT 0,
  es1_prcompra DECIMAL(16,4) NOT NULL DEFAULT 0,
  es1_prvarejo DECIMAL(16,4) NOT NULL DEFAULT 0,
  cgv_cod INT(11) NOT NULL DEFAULT 0,
  pv2_reservado SMALLINT(1) NOT NULL DEFAULT 0,
  pv2_margem DECIMAL(16,4) NOT NULL DEFAULT 0,
  pv2_qtotal DECIMAL(16,3) NOT NULL DEFAULT 0,
  pv2_hora TIME NULL,
  es1_pmz DECIMAL(16,4) NOT NULL DEFAULT 0,
  pv2_descontoval DECIMAL(16,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (pv1_cod, pv1_empresa, pv2_nitem)
);

CREATE TABLE IF NOT EXISTS pv2_aux (
  pv1_cod INT(11) NOT NULL,
  pv1_empresa INT(11) NOT NULL DEFAULT 0,
  pv2_nitem INT(11) NOT NULL DEFAULT 0,
  pv2_status INT(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (pv1_cod, pv1_empresa, pv2_nitem)
);

CREATE TABLE IF NOT EXISTS pv1_cond (
  pv1_cod INT(11) NOT NULL,
  pv1_empresa INT(11) NOT NULL DEFAULT 0,
  pv1_data DATETIME NULL,
  fn4_cod INT(11) NOT NULL DEFAULT 0,
  cgv_cod INT(11) NOT NULL DEFAULT 0,
  pv1_tipo INT(11) NOT NULL DEFAULT 0,
  pv1_valor DECIMAL(16,2) NOT NULL DEFAULT 0,
  valentrada DECIMAL(16,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (pv1_cod, pv1_empresa, pv1_tipo)
);

-- NAPP/SmartMob sales summaries: the invoices (fa7/fa8) and operation kinds (cgh) they add to
-- the POS logs.
CREATE TABLE IF NOT EXISTS cgh (
  cgh_cod INT(11) NOT NULL,
  cgh_desc VARCHAR(60) NOT NULL DEFAULT '',
  cgh_venda SMALLINT(1) NOT NULL DEFAULT 0,
  cgh_finan SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cgh_cod)
);

CREATE TABLE IF NOT EXISTS fa7 (
  fa7_num INT(11) NOT NULL,
  fa7_serie VARCHAR(3) NOT NULL DEFAULT '',
  fa7_empresa INT(11) NOT NULL DEFAULT 0,
  fa7_emis DATE NULL,
  fa7_horasaida VARCHAR(8) NULL,
  fa7_status CHAR(1) NOT NULL DEFAULT '',
  nfe_transmitida SMALLINT(1) NOT NULL DEFAULT 0,
  nfe_chave VARCHAR(44) NOT NULL DEFAULT '',
  PRIMARY KEY (fa7_num, fa7_serie, fa7_empresa)
);

CREATE TABLE IF NOT EXISTS fa8 (
  fa7_num INT(11) NOT NULL,
  fa7_serie VARCHAR(3) NOT NULL DEFAULT '',
  fa7_empresa INT(11) NOT NULL DEFAULT 0,
  fa8_item INT(11) NOT NULL DEFAULT 0,
  fa8_data DATE NULL,
  cgh_cod INT(11) NOT NULL DEFAULT 0,
  es1_cod BIGINT NOT NULL DEFAULT 0,
  fa8_quant DECIMAL(16,3) NOT NULL DEFAULT 0,
  fa8_vtotaldesc DECIMAL(16,2) NOT NULL DEFAULT 0,
  es1_prcompra DECIMAL(16,4) NOT NULL DEFAULT 0,
  es1_prcusto DECIMAL(16,4) NOT NULL DEFAULT 0,
  es1_pmz DECIMAL(16,4) NOT NULL DEFAULT 0,
  fa8_margem DECIMAL(16,4) NOT NULL DEFAULT 0,
  es1_tributacao VARCHAR(3) NOT NULL DEFAULT '',
  es1_piscofins SMALLINT(2) NOT NULL DEFAULT 1,
  PRIMARY KEY (fa7_num, fa7_serie, fa7_empresa, fa8_item)
);
