-- CydeRo (painel NFC-e): tabelas que o painel lê e que nenhum outro passo cria.
-- As tabelas do serviço WSLinear (wslinearMMyy_arqs, wslinear_fxinut, integracao_logs, ...)
-- são criadas pelo próprio serviço (Estrutura) ou por 012/020.

-- Caixas (PDVs) de cada filial: tipo 3 = NFC-e, 2 = SAT; ecf_cessado = 1 para caixa desativado.
CREATE TABLE IF NOT EXISTS cadecf (
  filial INT(3) NOT NULL DEFAULT 0,
  caixa INT(3) NOT NULL DEFAULT 0,
  tipo INT(2) NOT NULL DEFAULT 3,
  ecf_cessado INT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (filial, caixa, tipo)
);

-- Logs das integrações (aba Integrações e --externopainelcrm); mesmas colunas que o serviço cria.
CREATE TABLE IF NOT EXISTS integracao_logs (
  id INT(10) NOT NULL AUTO_INCREMENT,
  nome_integracao VARCHAR(25) NOT NULL DEFAULT '',
  data DATE DEFAULT NULL,
  hora VARCHAR(25) NOT NULL DEFAULT '',
  filial INT(3) NOT NULL DEFAULT 0,
  origem VARCHAR(25) NOT NULL DEFAULT '',
  id_origem VARCHAR(25) NOT NULL DEFAULT '',
  url VARCHAR(255) NOT NULL DEFAULT '',
  retorno LONGTEXT,
  payload LONGTEXT,
  status INT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (id),
  INDEX idx_ws01 (id)
);
