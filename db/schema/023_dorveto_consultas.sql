-- DorveTo: ERP tables read and written by the PDV queries of api/ConsultasSG
-- (SG_VALIDARDADOSPDV, SG_DEVOLUCAO, SG_VASILHAME), columns as the code reads them.

-- coupons of the checkouts (the RV check of SG_VALIDARDADOSPDV reads the last one)
CREATE TABLE IF NOT EXISTS logcnf (empresa int NOT NULL DEFAULT 0, caixa varchar(3) NOT NULL DEFAULT '', cupom int NOT NULL DEFAULT 0, data datetime NULL, KEY index2 (empresa, caixa, data));

-- product returns: header and items
CREATE TABLE IF NOT EXISTS devolucao_prod (codigo bigint NOT NULL DEFAULT 0, codempresa int NOT NULL DEFAULT 0, status int NOT NULL DEFAULT 0, codcliente bigint NOT NULL DEFAULT 0, cgv_cod int NOT NULL DEFAULT 0,
  datadevolv date NULL, pdv_cupom varchar(10) NOT NULL DEFAULT '', pdv_dtcupom varchar(30) NOT NULL DEFAULT '', pdv_caixa varchar(3) NOT NULL DEFAULT '', PRIMARY KEY (codigo, codempresa));
CREATE TABLE IF NOT EXISTS prod_devolvido (coddevolucao bigint NOT NULL DEFAULT 0, codempresa int NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0, qtde decimal(16,3) NOT NULL DEFAULT 0,
  preco decimal(16,3) NOT NULL DEFAULT 0, desconto decimal(16,2) NOT NULL DEFAULT 0, acrescimo decimal(16,2) NOT NULL DEFAULT 0, valorst decimal(16,2) NOT NULL DEFAULT 0, valoripi decimal(16,2) NOT NULL DEFAULT 0, KEY (coddevolucao, codempresa));

-- returnable container tickets: header and items; the product's container code
CREATE TABLE IF NOT EXISTS vasilhames (vas_cod bigint NOT NULL DEFAULT 0, vas_empresa int NOT NULL DEFAULT 0, cg1_cod bigint NOT NULL DEFAULT 0, vas_dtEntrega date NULL, vas_status int NOT NULL DEFAULT 0,
  vas_observacao varchar(255) NOT NULL DEFAULT '', caixa varchar(3) NOT NULL DEFAULT '', cupom varchar(6) NOT NULL DEFAULT '', dt_venda date NULL, vas_datahora_inclusao datetime NULL, vas_usuario_inclusao int NOT NULL DEFAULT 0,
  PRIMARY KEY (vas_cod, vas_empresa));
CREATE TABLE IF NOT EXISTS vasilhames_itens (vas_cod bigint NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0, item_qtde int NOT NULL DEFAULT 0, item_qtdetrocado int NOT NULL DEFAULT 0,
  emprestimo int NOT NULL DEFAULT 0, emprestimo_efetivado int NOT NULL DEFAULT 0, cupom int NOT NULL DEFAULT 0, data_cupom datetime NULL, caixa int NOT NULL DEFAULT 0, KEY (vas_cod));
ALTER TABLE es1 ADD COLUMN IF NOT EXISTS es1_vasilhame bigint NOT NULL DEFAULT 0;
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_tipopessoa char(1) NOT NULL DEFAULT 'F';
