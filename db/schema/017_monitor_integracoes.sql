
-- Delivery apps (iPão 0, SuperOn 1) enabled for the store.
CREATE TABLE IF NOT EXISTS integracao_delivery (
  codigo_aplicativo SMALLINT(2) NOT NULL,
  ativo SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (codigo_aplicativo)
);
