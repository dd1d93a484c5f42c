-- 016_MideZo: tables the remaining monitor jobs write that nothing else creates.
-- Demander (job 78): salesman licences per branch, written by LicencaDemander.Gravar.
CREATE TABLE IF NOT EXISTS control_sallesman (
  id_branch INT NOT NULL,
  count_sallesman INT NOT NULL DEFAULT 0,
  PRIMARY KEY (id_branch)
);

-- Closing 41 (ProcessaEstoqueProduto): ideal stock from the turnover days, and the critical,
-- minimum and maximum stock as a share of it, per section, department or family.
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_diasgiro int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_es decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_estcritico decimal(12,3) NOT NULL DEFAULT 0;
ALTER TABLE st_familia
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;
ALTER TABLE st_departamento
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;
ALTER TABLE st_secao
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;

-- MixFiscal XML upload (job 121): its switch and log retention, the issued NF-e XMLs (gzip,
-- base64) by invoice, the invoice model, and the stores' profile that groups branches.
CREATE TABLE IF NOT EXISTS integracaomixfiscal (
  id INT NOT NULL AUTO_INCREMENT,
  dias INT NOT NULL DEFAULT 0,
  envioxml SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS nfelog (
  fa7_num INT NOT NULL,
  fa7_serie VARCHAR(3) NOT NULL DEFAULT '',
  fa7_modelo VARCHAR(2) NOT NULL DEFAULT '55',
  fa7_empresa INT NOT NULL DEFAULT 0,
  fa7_emis DATE NULL,
  arquivoxml LONGTEXT NULL,
  PRIMARY KEY (fa7_num, fa7_serie, fa7_modelo, fa7_empresa)
);
ALTER TABLE fa7 ADD COLUMN IF NOT EXISTS fa7_modelo VARCHAR(2) NOT NULL DEFAULT '55';
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS emp_perfilfigura INT NOT NULL DEFAULT 0;
