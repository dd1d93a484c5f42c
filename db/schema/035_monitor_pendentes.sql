-- 016_MideZo: tables and columns the remaining monitor jobs read and write (TEF institutions,
-- card wallets, cheques, scheduled NCM changes, Scanntech promotions, AntecipeHoje split).
-- TEF institutions (job 106 registers the month's TEF log institutions; job 133 looks up the card
-- wallet by institution, brand and authorizer codes).
CREATE TABLE IF NOT EXISTS st_instituicaocartaotef (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(100) NOT NULL DEFAULT '',
  tab_valor decimal(10,2) NOT NULL DEFAULT 0,
  cod_bandsitef int(5) NULL DEFAULT NULL,
  cod_autorsitef int(5) NULL DEFAULT NULL,
  PRIMARY KEY (tab_cod)
);
-- Cheques (job 12, ContasReceber.ChequesParaProcessamento): the return reason and the cheque's
-- bank number of a receivable.
ALTER TABLE fn1
  ADD COLUMN IF NOT EXISTS fn1_motivodevolucao int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_banco_num int(4) NOT NULL DEFAULT 0;
-- Scheduled NCM changes (job 104): each product's new NCM, CEST and benefit from its start date
-- (atualizado 1 once applied to es1), and the federal table's new NCMs with the date they start,
-- which postpones a change scheduled earlier.
CREATE TABLE IF NOT EXISTS es1_agendancm (
  es1_cod bigint(20) NOT NULL DEFAULT 0,
  ncm varchar(10) NOT NULL DEFAULT '',
  cest varchar(10) NOT NULL DEFAULT '',
  es1_beneficio varchar(10) NOT NULL DEFAULT '',
  inicio date NOT NULL,
  atualizado smallint(1) NOT NULL DEFAULT 0,
  KEY (ncm, inicio)
);
CREATE TABLE IF NOT EXISTS st_ncm_rfb_new (
  ncm varchar(10) NOT NULL DEFAULT '',
  inicio date NULL DEFAULT NULL,
  PRIMARY KEY (ncm)
);
-- Scanntech promotions (job 20, Promocao.Cancelar): a promotion the partner rejects is switched off.
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS ativo smallint(1) NOT NULL DEFAULT 1;
-- SmartTEF receipts (job 133, SmartTEFGetStatus.RecuperaCarteira): the treasury wallet of a card
-- payment, found by TEF institution, modality and condition, and installments, through the
-- wallet's TEF links or its own TEF columns; only active wallets, and a wallet due by emission
-- date (tipovencimento 7, dtemissao 1) only for days between prazo and vencimento.
ALTER TABLE carteiras
  ADD COLUMN IF NOT EXISTS ativo int(1) NOT NULL DEFAULT 1,
  ADD COLUMN IF NOT EXISTS dtemissao int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS prazo int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS vencimento int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS instituicaotef int(6) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS modalidadetef int(2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS modalidadetefcond int(2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS parcelastef int(2) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS carteiras_tef (
  cod_carteira int(6) NOT NULL DEFAULT 0,
  emp_carteira int(4) NOT NULL DEFAULT 0,
  instituicaotef int(6) NOT NULL DEFAULT 0,
  modalidadetef int(2) NOT NULL DEFAULT 0,
  modalidadetefcond int(2) NOT NULL DEFAULT 0,
  parcelastef int(2) NOT NULL DEFAULT 0,
  KEY (cod_carteira, emp_carteira)
);
