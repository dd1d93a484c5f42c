-- 016_MideZo: columns and tables the monitor's remaining jobs read (loaded after the other files).
-- MercaFacil operators export (001 ListaOperadores): the operator's CPF, store and change dates.
ALTER TABLE operador ADD COLUMN IF NOT EXISTS cpf varchar(14) NOT NULL DEFAULT '';
ALTER TABLE operador ADD COLUMN IF NOT EXISTS empresa int(6) NOT NULL DEFAULT 0;
ALTER TABLE operador ADD COLUMN IF NOT EXISTS data_hora_cadastro datetime NULL DEFAULT NULL;
ALTER TABLE operador ADD COLUMN IF NOT EXISTS data_hora_alteracao datetime NULL DEFAULT NULL;
