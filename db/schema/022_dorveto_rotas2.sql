-- DorveTo routes (after 021_dorveto_rotas.sql): tables and columns of the number range,
-- remote release, biometrics and SGR routes, as the code reads them.

-- NFC-e number ranges per checkout (api/Consulta, api/ConsutaSGFaixaRV); status 0 reserved, 1 in use, 2 finished
CREATE TABLE IF NOT EXISTS cadecf_faixa (id int NOT NULL AUTO_INCREMENT, filial int NOT NULL DEFAULT 0, serie int NOT NULL DEFAULT 0,
  caixa int NOT NULL DEFAULT 0, inicial bigint NOT NULL DEFAULT 0, final bigint NOT NULL DEFAULT 0, status int NOT NULL DEFAULT 0, PRIMARY KEY (id));
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS nfce_serie varchar(3) NOT NULL DEFAULT '';
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS nfce_reserva int NOT NULL DEFAULT 0;

-- customer lookup by CPF/CNPJ (api/DadosCliente)
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_cpf varchar(14) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_rg varchar(20) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_end varchar(100) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_numero varchar(10) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_compl varchar(60) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_bairro varchar(60) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_cidade varchar(60) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_uf varchar(2) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_cep varchar(10) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_inscestadual varchar(20) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_inscmunicipal varchar(20) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_ibge varchar(10) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_celular varchar(20) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_email varchar(100) NOT NULL DEFAULT '';

-- remote supervisor release requested by a checkout (api/LiberacaoRemota); status 1 released, 2 refused
CREATE TABLE IF NOT EXISTS liberacaopdv (id int NOT NULL AUTO_INCREMENT, empresa int NOT NULL DEFAULT 0, operador int NOT NULL DEFAULT 0,
  caixa int NOT NULL DEFAULT 0, observacao varchar(255) NOT NULL DEFAULT '', datahora varchar(30) NOT NULL DEFAULT '', cupom int NOT NULL DEFAULT 0,
  codtipoliberacao int NOT NULL DEFAULT 0, status smallint NOT NULL DEFAULT 0, usuariolibera smallint NOT NULL DEFAULT 0, PRIMARY KEY (id));

-- operators' fingerprints (api/Biometria)
ALTER TABLE operador ADD COLUMN IF NOT EXISTS biometria int NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS operador_biometria (id int NOT NULL AUTO_INCREMENT, filial int NOT NULL DEFAULT 0, skey varchar(100) NOT NULL DEFAULT '',
  id_opr int NOT NULL DEFAULT 0, template text, hashbio text, idmarcamodelo int NOT NULL DEFAULT 0, PRIMARY KEY (id));

-- SGR order export (api/Sgr/Pedido) and loads (api/Sgr/Carga)
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_pedcompracliente varchar(30) NOT NULL DEFAULT '';
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_impresso int NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_cupom bigint NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS pv1_ifood (id bigint NOT NULL AUTO_INCREMENT, pv1_cod bigint NOT NULL DEFAULT 0, pv1_empresa int NOT NULL DEFAULT 0,
  pv1_frete decimal(16,2) NOT NULL DEFAULT 0, pv1_despesas decimal(16,2) NOT NULL DEFAULT 0, pv1_desconto decimal(16,2) NOT NULL DEFAULT 0, PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS pv2_ifood (id bigint NOT NULL AUTO_INCREMENT, id_order bigint NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0,
  ordenacao int NOT NULL DEFAULT 0, ifood_observacoes varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS st_um (tab_cod varchar(2) NOT NULL, tab_desc varchar(50) NOT NULL DEFAULT '', PRIMARY KEY (tab_cod));
ALTER TABLE st_um ADD COLUMN IF NOT EXISTS tab_valor varchar(20) NOT NULL DEFAULT '';
