-- TaltaBex: what the NFC-e / CF-e SAT log processing reads beyond 012_core.sql (empresa, es1a,
-- icms, st_piscofins and the rest of es1 are there). The monthly log tables (log{loja}cfe{yyMM},
-- ...trib, ...pis, ...rtc) are created by the code (clsGeralProcXml.CriarTabelasLog).
-- This file loads before 012_core.sql: es1 is created here when missing, 012 adds its columns.

-- PIS/COFINS code, CST and nature of revenue of a product (AutorizacaoCFe, ProcessamentosNFCe)
CREATE TABLE IF NOT EXISTS es1 (
  es1_cod bigint NOT NULL DEFAULT 0,
  es1_empresa int(4) NOT NULL DEFAULT 1,
  PRIMARY KEY (es1_cod, es1_empresa)
);
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_pisconfins int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_cstpis varchar(3) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS pis_natreceita varchar(3) NOT NULL DEFAULT '';

-- PIS/COFINS codes of a product in force between inicio and termino
CREATE TABLE IF NOT EXISTS es1k (
  es1_cod bigint NOT NULL DEFAULT 0,
  es1_empresa int(4) NOT NULL DEFAULT 1,
  es1_piscofins int(4) NULL DEFAULT NULL,
  es1_cstpis varchar(3) NULL DEFAULT NULL,
  pis_natreceita varchar(3) NULL DEFAULT NULL,
  inicio date NULL DEFAULT NULL,
  termino date NULL DEFAULT NULL,
  KEY idx_es1k (es1_cod, es1_empresa)
);

-- Closed fiscal months (Util.PossuiFechamentoFiscal: month name and two-digit year)
CREATE TABLE IF NOT EXISTS livro_fechamento (
  empresa int(4) NOT NULL DEFAULT 0,
  mes varchar(20) NOT NULL DEFAULT '',
  ano varchar(2) NOT NULL DEFAULT ''
);
