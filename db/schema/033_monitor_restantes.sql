-- MideZo: tables the remaining monitor jobs write that nothing else creates.
-- Demander (job 78): salesman licences per branch, written by LicencaDemander.Gravar.
CREATE TABLE IF NOT EXISTS control_sallesman (
  id_branch INT NOT NULL,
  count_sallesman INT NOT NULL DEFAULT 0,
  PRIMARY KEY (id_branch)
);

-- Closing 41 (ProcessaEstoqueProduto): ideal stock from the turnover days, and the critical,
-- minimum and maximum stock as a share of it, per section, department or family.
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_diasgiro int NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_es decimal(12,3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_estcritico decimal(12,3) NOT NULL DEFAULT 0;
ALTER TABLE st_familia
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;
ALTER TABLE st_departamento
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;
ALTER TABLE st_secao
  ADD COLUMN IF NOT EXISTS estoque_critico decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_minimo decimal(6,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS estoque_maximo decimal(6,2) NOT NULL DEFAULT 0;

-- MixFiscal XML upload (job 121): its switch and log retention, the issued NF-e XMLs (gzip,
-- base64) by invoice, the invoice model, and the stores' profile that groups branches.
CREATE TABLE IF NOT EXISTS integracaomixfiscal (
  id INT NOT NULL AUTO_INCREMENT,
  dias INT NOT NULL DEFAULT 0,
  envioxml SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS nfelog (
  fa7_num INT NOT NULL,
  fa7_serie VARCHAR(3) NOT NULL DEFAULT '',
  fa7_modelo VARCHAR(2) NOT NULL DEFAULT '55',
  fa7_empresa INT NOT NULL DEFAULT 0,
  fa7_emis DATE NULL,
  arquivoxml LONGTEXT NULL,
  PRIMARY KEY (fa7_num, fa7_serie, fa7_modelo, fa7_empresa)
);
ALTER TABLE fa7 ADD COLUMN IF NOT EXISTS fa7_modelo VARCHAR(2) NOT NULL DEFAULT '55';
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS emp_perfilfigura INT NOT NULL DEFAULT 0;

-- Treasury closing 35 (BaixaAutomaticaTesouraria) and cheque batches 14 (ProcessaLotes): extra
-- fees, the treasury cash rows of a title, the bank/cash movements with their control row, and
-- the title's cheque fields.
CREATE TABLE IF NOT EXISTS st_taxas (
  tab_cod INT NOT NULL,
  tab_desc VARCHAR(60) NOT NULL DEFAULT '',
  tp_operacao CHAR(1) NOT NULL DEFAULT '-',
  PRIMARY KEY (tab_cod)
);
CREATE TABLE IF NOT EXISTS tes_caixa (
  numero INT NOT NULL AUTO_INCREMENT,
  codempresa INT NOT NULL DEFAULT 0,
  fn1_num BIGINT NOT NULL DEFAULT 0,
  fn5_num BIGINT NOT NULL DEFAULT 0,
  PRIMARY KEY (numero),
  KEY idx_fn1 (fn1_num, codempresa)
);
CREATE TABLE IF NOT EXISTS fn5 (
  fn5_num BIGINT NOT NULL,
  fn5_empresa INT NOT NULL DEFAULT 0,
  cg6_cod BIGINT NOT NULL DEFAULT 0,
  fn5_doc VARCHAR(30) NOT NULL DEFAULT '',
  fn5_data DATETIME NULL,
  fn5_recpag CHAR(1) NOT NULL DEFAULT '',
  fn5_hist VARCHAR(255) NOT NULL DEFAULT '',
  fn5_valor DECIMAL(16,2) NOT NULL DEFAULT 0,
  fnb_cod VARCHAR(20) NOT NULL DEFAULT '',
  fn5_tipo VARCHAR(2) NOT NULL DEFAULT '',
  fn5_dtdoc DATE NULL,
  fn1_num BIGINT NOT NULL DEFAULT 0,
  fn1_parc INT NOT NULL DEFAULT 0,
  cc_cod INT NOT NULL DEFAULT 0,
  fn5_dtdigitacao DATE NULL,
  PRIMARY KEY (fn5_num),
  KEY idx_fn1 (fn1_num, fn5_empresa)
);
CREATE TABLE IF NOT EXISTS fn5_aux (
  fn5_num BIGINT NOT NULL,
  fn5_empresa INT NOT NULL DEFAULT 0,
  datahora_inclusao DATETIME NULL,
  datahora_alteracao DATETIME NULL,
  usuario_inclusao INT NOT NULL DEFAULT 0,
  usuario_alteracao INT NULL,
  origem INT NOT NULL DEFAULT 0,
  PRIMARY KEY (fn5_num)
);
ALTER TABLE fn1
  ADD COLUMN IF NOT EXISTS fn1_cheque VARCHAR(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn1_dtcheque DATETIME NULL,
  ADD COLUMN IF NOT EXISTS fn1_devcheque DATE NULL;
CREATE TABLE IF NOT EXISTS lote (
  lot_num INT NOT NULL,
  lot_empresa INT NOT NULL DEFAULT 0,
  lot_data DATE NULL,
  lot_deposito DATE NULL,
  cg6_cod INT NOT NULL DEFAULT 0,
  lot_total DECIMAL(16,2) NOT NULL DEFAULT 0,
  lot_status SMALLINT NOT NULL DEFAULT 0,
  lot_portador VARCHAR(60) NOT NULL DEFAULT '',
  PRIMARY KEY (lot_num, lot_empresa)
);
CREATE TABLE IF NOT EXISTS lote_item (
  lot_num INT NOT NULL,
  lot_empresa INT NOT NULL DEFAULT 0,
  fn1_num BIGINT NOT NULL,
  fn1_empresa INT NOT NULL DEFAULT 0,
  status SMALLINT NOT NULL DEFAULT 0,
  PRIMARY KEY (lot_num, lot_empresa, fn1_num, fn1_empresa)
);

-- Automatic restocking 37 (ReposicaoAutomaticaMercadoria): products bought through the central
-- distribution, the product's last change, and the supplier's name and payment terms.
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_pd_central SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS es1_dtalteracao DATE NULL,
  ADD COLUMN IF NOT EXISTS es1_hralteracao VARCHAR(8) NOT NULL DEFAULT '00:00:00',
  ADD COLUMN IF NOT EXISTS es1_composicaopdv SMALLINT(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS es1_composicaopdvpreco SMALLINT(1) NOT NULL DEFAULT 0;
ALTER TABLE cg2
  ADD COLUMN IF NOT EXISTS cg2_nome VARCHAR(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg2_codcondpag INT NOT NULL DEFAULT 0;
ALTER TABLE cm11a ADD COLUMN IF NOT EXISTS cmd_quant DECIMAL(16,3) NOT NULL DEFAULT 0;
ALTER TABLE cm11
  ADD COLUMN IF NOT EXISTS cm11_bonificacao DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_despesa DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_transp INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_mult DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_ipiavulso DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_descontoavulso DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_area DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_diasgiro INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_endcobranca VARCHAR(100) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cm11_numbonif INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_empbonif INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_descfinanceiro DECIMAL(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_prazoentrega INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_user VARCHAR(20) NOT NULL DEFAULT '';
CREATE TABLE IF NOT EXISTS es1h (
  es1_cod INT NOT NULL,
  es1_empresa INT NOT NULL DEFAULT 0,
  cg2_cod INT NOT NULL DEFAULT 0,
  es1_um VARCHAR(6) NOT NULL DEFAULT '',
  PRIMARY KEY (es1_cod, es1_empresa, cg2_cod)
);

-- Expiry-lot settlement 80 (BaixaAutomaticaLotesValidade): the product lots with their expiry,
-- the ERP's daily closings, and the date stamps of the monitor's daily jobs.
CREATE TABLE IF NOT EXISTS es1v (
  es1v_id INT NOT NULL AUTO_INCREMENT,
  es1_cod INT NOT NULL DEFAULT 0,
  es1_empresa INT NOT NULL DEFAULT 0,
  es1v_quant DECIMAL(16,3) NOT NULL DEFAULT 0,
  es1v_dtvalidade DATE NULL,
  es1v_status SMALLINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (es1v_id),
  KEY idx_produto (es1_cod, es1_empresa)
);
CREATE TABLE IF NOT EXISTS fechamento (
  data DATE NOT NULL,
  PRIMARY KEY (data)
);
CREATE TABLE IF NOT EXISTS versao_data (
  auditoria DATETIME NULL,
  movpreco DATETIME NULL,
  baixa_validadeProd DATETIME NULL
);

-- Closing 42 (ClassificacaoAbc): the ABC result per product and store, the product's type, its
-- supplier and buyer in the store, and the invoice's CFOP, customer and salesman.
CREATE TABLE IF NOT EXISTS es1abc (
  es1_cod INT NOT NULL,
  es1_empresa INT NOT NULL DEFAULT 1,
  es1_ranking INT NOT NULL DEFAULT 0,
  es1_classe VARCHAR(2) NOT NULL DEFAULT '',
  es1_classgrupo VARCHAR(1) NOT NULL DEFAULT '',
  es1_rankinggrupo INT NOT NULL DEFAULT 0,
  PRIMARY KEY (es1_cod, es1_empresa)
);
ALTER TABLE es1p ADD COLUMN IF NOT EXISTS es1_tipo CHAR(2) NOT NULL DEFAULT '';
-- The NAPP routine (job 72) keeps a copy made LIKE es1p and refills it with SELECT *.
ALTER TABLE IF EXISTS sm_resumo_es1p ADD COLUMN IF NOT EXISTS es1_tipo CHAR(2) NOT NULL DEFAULT '';
ALTER TABLE es1
  ADD COLUMN IF NOT EXISTS cg2_cod INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg9_cod INT NOT NULL DEFAULT 0;
ALTER TABLE fa7
  ADD COLUMN IF NOT EXISTS fa7_cfop INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_cod INT NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cgv_cod INT NOT NULL DEFAULT 0;

-- A payable's extra charges and cost split: the monitor's start installs a trigger that deletes a
-- deleted payable's charges (MysqlTriggers.CriarTriggetFn2Delete), and AntecipeHoje copies both to
-- the advance's new payable.
CREATE TABLE IF NOT EXISTS fn2_taxaextra (
  fn2_num INT(11) NOT NULL DEFAULT 0,
  fn2_empresa INT(11) NOT NULL DEFAULT 0,
  cod_taxa VARCHAR(10) NOT NULL DEFAULT '',
  vlr_taxa DECIMAL(16,2) NOT NULL DEFAULT 0,
  per_taxa DECIMAL(10,3) NOT NULL DEFAULT 0,
  fn6_cod INT(11) NOT NULL DEFAULT 0,
  aplicado_na_baixa INT(1) NOT NULL DEFAULT 0,
  registrado_por_migracao INT(1) NOT NULL DEFAULT 0,
  KEY (fn2_num, fn2_empresa)
);
CREATE TABLE IF NOT EXISTS fn2_rateio (
  fn2_num INT(11) NOT NULL DEFAULT 0,
  fn2_empresa INT(11) NOT NULL DEFAULT 0,
  fnb_cod INT(11) NOT NULL DEFAULT 0,
  fn2_valor DECIMAL(16,2) NOT NULL DEFAULT 0,
  fn2_valor_bruto DECIMAL(16,2) NOT NULL DEFAULT 0,
  fn2_valor_perc DECIMAL(10,3) NOT NULL DEFAULT 0,
  emp_rateio INT(11) NOT NULL DEFAULT 0,
  id_vinculacao INT(11) NOT NULL DEFAULT 0,
  KEY (fn2_num, fn2_empresa)
);
