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
