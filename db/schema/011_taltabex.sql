-- 011_TaltaBex: the tables the NFC-e / CF-e SAT log processing reads. The monthly log tables
-- (log{loja}cfe{yyMM}, ...trib, ...pis, ...rtc) are created by the code (clsGeralProcXml.CriarTabelasLog).

-- Store by its CNPJ (ValidacaoCFe: emit.CNPJ -> emp_codigo)
CREATE TABLE IF NOT EXISTS empresa (
  emp_codigo INT NOT NULL,
  emp_cgc VARCHAR(14) NULL,
  PRIMARY KEY (emp_codigo)
);

-- Products per store with PIS/COFINS and ICMS codes
CREATE TABLE IF NOT EXISTS es1 (
  es1_cod BIGINT NOT NULL,
  es1_empresa INT NOT NULL,
  es1_pisconfins INT NULL,
  es1_cstpis VARCHAR(3) NULL,
  pis_natreceita VARCHAR(3) NULL,
  es1_tributacao VARCHAR(10) NULL,
  PRIMARY KEY (es1_cod, es1_empresa)
);

-- PIS/COFINS codes of a product in force between inicio and termino
CREATE TABLE IF NOT EXISTS es1k (
  es1_cod BIGINT NOT NULL,
  es1_empresa INT NOT NULL,
  es1_piscofins INT NULL,
  es1_cstpis VARCHAR(3) NULL,
  pis_natreceita VARCHAR(3) NULL,
  inicio DATE NULL,
  termino DATE NULL
);

-- Bar codes of the products
CREATE TABLE IF NOT EXISTS es1a (
  es1_codbarra VARCHAR(14) NOT NULL,
  es1_cod BIGINT NOT NULL,
  PRIMARY KEY (es1_codbarra)
);

-- PIS (tab_valor) and COFINS (tab_cofins) rates by code
CREATE TABLE IF NOT EXISTS st_piscofins (
  tab_cod INT NOT NULL,
  tab_valor DECIMAL(10,4) NULL,
  tab_cofins DECIMAL(10,4) NULL,
  PRIMARY KEY (tab_cod)
);

-- ICMS taxation code -> register code
CREATE TABLE IF NOT EXISTS icms (
  codigo VARCHAR(10) NOT NULL,
  codpdv VARCHAR(10) NULL,
  PRIMARY KEY (codigo)
);

-- Closed fiscal months (Util.PossuiFechamentoFiscal)
CREATE TABLE IF NOT EXISTS livro_fechamento (
  empresa INT NOT NULL,
  mes VARCHAR(20) NOT NULL,
  ano VARCHAR(2) NOT NULL
);
