-- E-Promo (SGWeb app) jobs of the monitor (016): the ERP tables they read that no other file creates.
-- The PDV's discount log: one row per item discount of a coupon; tipo 7 is an E-Promo
-- (app-exclusive) discount, read by EnvioVendas (and tipo 8 by the MercaFacil sales).
CREATE TABLE IF NOT EXISTS logdesconto (
  empresa int(4) NOT NULL DEFAULT 0,
  data date NULL DEFAULT NULL,
  caixa varchar(3) NOT NULL DEFAULT '',
  cupom varchar(6) NOT NULL DEFAULT '',
  item varchar(6) NOT NULL DEFAULT '',
  tipo int(2) NOT NULL DEFAULT 0,
  vlr_desconto decimal(16,2) NOT NULL DEFAULT 0,
  KEY idx_logdesconto (cupom, caixa, data)
);

-- The app's customers imported by ImportarClientesApp (Cliente.ImportarSGWeb) keep their
-- registration and last-change dates in the customer table.
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_dtcad date NULL DEFAULT NULL;
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_dtalteracao datetime NULL DEFAULT NULL;
