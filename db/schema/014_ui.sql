-- LinearMonitorUI: tables its screens read that no lower schema file creates.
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

-- E-Promo sale sends and their answers (EPromoMonitoramento).
CREATE TABLE IF NOT EXISTS epromo_logs (
  id int AUTO_INCREMENT PRIMARY KEY,
  loja int(5) NOT NULL DEFAULT 1,
  caixa varchar(3) NOT NULL DEFAULT '000',
  cupom varchar(6) NOT NULL DEFAULT '000000',
  data date NULL,
  cancelamento smallint(1) NOT NULL DEFAULT 0,
  url varchar(255) NOT NULL DEFAULT '',
  json longtext NULL,
  entidade varchar(100) NOT NULL DEFAULT '',
  verbo_http varchar(15) NOT NULL DEFAULT '',
  codigo_retorno int(5) NOT NULL DEFAULT 0,
  mensagem_erro longtext NULL,
  possui_erro smallint(1) NOT NULL DEFAULT 0,
  data_requisicao date NULL,
  hora_requisicao varchar(8) NOT NULL DEFAULT '',
  reprocessamento int(1) NOT NULL DEFAULT 0,
  UNIQUE KEY unique_keys (cupom, data, caixa, loja, cancelamento)
);
