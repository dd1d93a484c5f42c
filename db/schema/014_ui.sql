-- 014_LinearMonitorUI: tables its screens read that no lower schema file creates.
-- Columns as the monitor's migrations (016 Scripts.cs) create them.
CREATE TABLE IF NOT EXISTS scanntech_venda_logs (
  id int NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cupom varchar(6) NOT NULL DEFAULT '',
  data date NOT NULL,
  caixa varchar(3) NOT NULL DEFAULT '0',
  loja varchar(3) NOT NULL DEFAULT '0',
  total_liquido decimal(16,3) NOT NULL DEFAULT 0,
  cancelamento smallint(1) NOT NULL DEFAULT 0,
  venda_transmitida smallint(1) NOT NULL DEFAULT 0,
  msg_erro_venda text NULL,
  fechamento_promocao_transmitido smallint(1) NOT NULL DEFAULT 0,
  msg_erro_promocao text NULL,
  fechamento_diario_transmitido smallint(1) NOT NULL DEFAULT 0,
  msg_erro_diario text NULL,
  jsonvenda longtext NULL,
  UNIQUE KEY unique_keys (cupom, data, caixa, loja, cancelamento),
  KEY idx_logfin (cancelamento, venda_transmitida, fechamento_diario_transmitido)
);

-- Product descriptions the sale items are shown with.
CREATE TABLE IF NOT EXISTS es1p (
  es1_cod bigint NOT NULL DEFAULT 0 PRIMARY KEY,
  es1_desc varchar(100) NOT NULL DEFAULT ''
);
