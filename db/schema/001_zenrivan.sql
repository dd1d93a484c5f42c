-- 009_CydeRoEntities: faixas de inutilização (CydeRoFxInut). As tabelas mensais cyderoMMyy_arqs
-- (CydeRoArqs) são criadas pelo programa quando o mês começa.
CREATE TABLE IF NOT EXISTS cydero_fxinut (
  id INT(10) NOT NULL AUTO_INCREMENT,
  Data DATE,
  Caixa INT(3) NOT NULL DEFAULT 0,
  Serie INT(3) NOT NULL DEFAULT 0,
  Filial INT(3) NOT NULL DEFAULT 0,
  NumINI INT(9) NOT NULL DEFAULT 0,
  NumFIM INT(9) NOT NULL DEFAULT 0,
  nProt VARCHAR(30) NULL DEFAULT NULL,
  XMLNFCE_INUT LONGTEXT NULL DEFAULT NULL,
  mes_salto VARCHAR(10) NULL DEFAULT NULL,
  PRIMARY KEY (id),
  INDEX IDX_O1 (id, Serie, Caixa, Data)
);
