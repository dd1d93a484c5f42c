-- 016_MideZo: columns and tables the monitor's remaining jobs read (loaded after the other files).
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
