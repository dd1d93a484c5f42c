-- MideZo, NielsenIQ export (job 122): the stores' settings (SFTP host, user and password as
-- the job's Encrypt gives them, the re-send range) and the per-day send status, in the shape the
-- job's CriarEstrutura leaves them, so a store can be set up before the job's first run.
CREATE TABLE IF NOT EXISTS `nielseniq_conf` (
  `empresa` SMALLINT(3) NOT NULL DEFAULT '0',
  `habilitado` INT(1) NULL DEFAULT NULL,
  `repositorio` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
  `Port` INT(6) NULL DEFAULT '46422',
  `user` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
  `pass` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
  `ultimoenvio` DATE NULL DEFAULT NULL,
  `reenvioinicio` DATE NULL DEFAULT NULL,
  `reenviofinal` DATE NULL DEFAULT NULL,
  PRIMARY KEY (`empresa`)
);
CREATE TABLE IF NOT EXISTS `nielseniq_transac` (
  `id` INT(10) NOT NULL AUTO_INCREMENT,
  `empresa` INT(10) NOT NULL DEFAULT '0',
  `data` DATE NOT NULL,
  `tipo` SMALLINT(1) NOT NULL DEFAULT '1',
  `obs` CHAR(250) NULL DEFAULT NULL COLLATE 'latin1_swedish_ci',
  PRIMARY KEY (`empresa`, `data`, `tipo`),
  INDEX `id` (`id`)
) COLLATE='latin1_swedish_ci';
