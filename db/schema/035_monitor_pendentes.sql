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
