-- MideZo: columns and tables the monitor's remaining jobs read (loaded after the other files).
-- MercaFacil operators export (001 ListaOperadores): the operator's CPF, store and change dates.
ALTER TABLE operador ADD COLUMN IF NOT EXISTS cpf varchar(14) NOT NULL DEFAULT '';
ALTER TABLE operador ADD COLUMN IF NOT EXISTS empresa int(6) NOT NULL DEFAULT 0;
ALTER TABLE operador ADD COLUMN IF NOT EXISTS data_hora_cadastro datetime NULL DEFAULT NULL;
ALTER TABLE operador ADD COLUMN IF NOT EXISTS data_hora_alteracao datetime NULL DEFAULT NULL;

-- ERP closings 39/40/41 (Produto lists and Produto.Gravar): prices, margins, stock limits, turnover.
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_desc varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_um2 varchar(6) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_qembc decimal(10,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_qembv decimal(10,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_estminimo decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_estmaximo decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_giro decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_ultpreco decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_hrpralterado time NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS es1_dtpralterado date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS es1_prsugestao decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_prsugestaomedia decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_ultmargem decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_margemcom decimal(10,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_marcado int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_impresso int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_classeabc varchar(2) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_classeabcqtde decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_classeabcdata date NULL DEFAULT NULL;

-- ERP maintenance: purchase suggestions settled after SUGESTAOCOMPRA_BAIXA_AUTO days (job 8) and the
-- customer credit limit worked out from the income (job 13, CLI_LIMITE_AUTO).
CREATE TABLE IF NOT EXISTS sugestaocompra (
  id int(11) NOT NULL AUTO_INCREMENT,
  data date NULL DEFAULT NULL,
  es1_cod bigint(20) NOT NULL DEFAULT 0,
  es1_empresa int(6) NOT NULL DEFAULT 0,
  quantidade decimal(12,3) NOT NULL DEFAULT 0,
  cm11_num varchar(10) NOT NULL DEFAULT '0',
  PRIMARY KEY (id)
);
ALTER TABLE cg1
  ADD COLUMN IF NOT EXISTS cg1_renda decimal(12,2) NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS cg1_limite decimal(12,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_limite2 decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_limiteseparado int(1) NOT NULL DEFAULT 0;

-- POS control SmartTEF (jobs 125/133; SmartTEFAuth creates the same tables when missing).
CREATE TABLE IF NOT EXISTS smarttef_auth (
  filial smallint(3) NOT NULL DEFAULT 0,
  auth longtext,
  validade datetime,
  PRIMARY KEY (filial)
);
CREATE TABLE IF NOT EXISTS smarttef_vendas (
  id int(11) NOT NULL AUTO_INCREMENT,
  cupom varchar(6) NOT NULL DEFAULT '',
  data date NOT NULL,
  caixa varchar(3) NOT NULL DEFAULT '',
  filial smallint(3) NOT NULL DEFAULT 0,
  valor decimal(16,3) NOT NULL DEFAULT 0,
  status smallint(1) NOT NULL DEFAULT 0,
  excluir smallint(1) NOT NULL DEFAULT 0,
  cpf varchar(20) NOT NULL DEFAULT '',
  nome varchar(255) NOT NULL DEFAULT '',
  json_envio longtext,
  json_envio_resposta longtext,
  json_consulta_resposta longtext,
  json_pagamentos longtext,
  operador varchar(14) NOT NULL DEFAULT '',
  PRIMARY KEY (id),
  INDEX idx1 (cupom, data, caixa, filial)
);
CREATE TABLE IF NOT EXISTS smarttef_vendas_pagamentos (
  id int(11) NOT NULL DEFAULT 0,
  nsu varchar(40) NOT NULL DEFAULT '',
  dtpagamento datetime,
  teftipo varchar(40) NOT NULL DEFAULT '',
  tefautorizacao varchar(40) NOT NULL DEFAULT '',
  valor decimal(16,3) NOT NULL DEFAULT 0,
  parcelas smallint(2) NOT NULL DEFAULT 0,
  INDEX idx1 (id),
  INDEX idx2 (dtpagamento)
);

-- NCM check (job 131, the API's PainelAnaliseNFCe.ProcessarNCM): the federal NCM table, the
-- CBS/IBS classification table and the product columns it copies.
CREATE TABLE IF NOT EXISTS st_ncm_rfb (
  ncm varchar(10) NOT NULL DEFAULT '',
  descricao varchar(255) NOT NULL DEFAULT '',
  inicio date NULL DEFAULT NULL,
  termino date NULL DEFAULT NULL,
  PRIMARY KEY (ncm)
);
CREATE TABLE IF NOT EXISTS st_cbsibs_classtrib (
  cst varchar(3) NOT NULL DEFAULT '',
  cclasstrib varchar(10) NOT NULL DEFAULT '',
  indnfce tinyint(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (cst, cclasstrib)
);
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_semelhante int(9) NOT NULL DEFAULT 0;
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_pdv tinyint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_cstcbs varchar(3) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS es1_cclasstrib varchar(10) NOT NULL DEFAULT '';

-- Closing 82 (ProcessarPagarPendente): payables past FIN_MAXIMO_DIAS_BAIXA days become pending.
ALTER TABLE fn2
  ADD COLUMN IF NOT EXISTS fn2_venc date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_dtbaixa date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_pendente int(1) NOT NULL DEFAULT 0;

-- Loyalty receipt exports (001 CupomRepository, iDever/Cresce Vendas): the cancellation kind of the
-- PDV's cancellation log and the card authorizer/brand names of the TEF log.
ALTER TABLE logcancel ADD COLUMN IF NOT EXISTS tipocancel int(1) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS st_autorizadora_sitef (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);
CREATE TABLE IF NOT EXISTS st_bandeira_sitef (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(60) NOT NULL DEFAULT '',
  PRIMARY KEY (tab_cod)
);

-- ERP maintenance 9/10 (customers blocked for overdue titles / no purchases): the customer's
-- auto-block flag and the block record's number, store and user.
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_autobloqueio int(1) NOT NULL DEFAULT 0;
ALTER TABLE cg1_bloqueio
  ADD COLUMN IF NOT EXISTS numero int(11) NOT NULL AUTO_INCREMENT UNIQUE,
  ADD COLUMN IF NOT EXISTS empresa int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS usuario varchar(30) NOT NULL DEFAULT '';

-- ERP maintenance 15 (ProcessaUltimoFechamentoCarteiraTesouraria): treasury wallets closed by
-- period (tipovencimento 9), with their last closing date (closing 35 joins them by store and
-- automatic settlement flag).
CREATE TABLE IF NOT EXISTS carteiras (
  codigo int(6) NOT NULL DEFAULT 0,
  empresa int(4) NOT NULL DEFAULT 0,
  baixa_automatica int(1) NOT NULL DEFAULT 0,
  descricao varchar(60) NOT NULL DEFAULT '',
  tipovencimento int(2) NOT NULL DEFAULT 0,
  meses int(4) NOT NULL DEFAULT 0,
  ultimofechamento date NULL DEFAULT NULL,
  PRIMARY KEY (codigo)
);
