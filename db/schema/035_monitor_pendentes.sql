-- MideZo: tables and columns the remaining monitor jobs read and write (TEF institutions,
-- card wallets, cheques, scheduled NCM changes, Scanntech promotions, AntecipeHoje split).
-- TEF institutions (job 106 registers the month's TEF log institutions; job 133 looks up the card
-- wallet by institution, brand and authorizer codes).
CREATE TABLE IF NOT EXISTS st_instituicaocartaotef (
  tab_cod int(6) NOT NULL DEFAULT 0,
  tab_desc varchar(100) NOT NULL DEFAULT '',
  tab_valor decimal(10,2) NOT NULL DEFAULT 0,
  cod_bandsitef int(5) NULL DEFAULT NULL,
  cod_autorsitef int(5) NULL DEFAULT NULL,
  PRIMARY KEY (tab_cod)
);
-- Cheques (job 12, ContasReceber.ChequesParaProcessamento): the return reason and the cheque's
-- bank number of a receivable.
ALTER TABLE fn1
  ADD COLUMN IF NOT EXISTS fn1_motivodevolucao int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg1_banco_num int(4) NOT NULL DEFAULT 0;
-- Scheduled NCM changes (job 104): each product's new NCM, CEST and benefit from its start date
-- (atualizado 1 once applied to es1), and the federal table's new NCMs with the date they start,
-- which postpones a change scheduled earlier.
CREATE TABLE IF NOT EXISTS es1_agendancm (
  es1_cod bigint(20) NOT NULL DEFAULT 0,
  ncm varchar(10) NOT NULL DEFAULT '',
  cest varchar(10) NOT NULL DEFAULT '',
  es1_beneficio varchar(10) NOT NULL DEFAULT '',
  inicio date NOT NULL,
  atualizado smallint(1) NOT NULL DEFAULT 0,
  KEY (ncm, inicio)
);
CREATE TABLE IF NOT EXISTS st_ncm_rfb_new (
  ncm varchar(10) NOT NULL DEFAULT '',
  inicio date NULL DEFAULT NULL,
  PRIMARY KEY (ncm)
);
-- Scanntech promotions (job 20, Promocao.Cancelar): a promotion the partner rejects is switched off.
ALTER TABLE promocao ADD COLUMN IF NOT EXISTS ativo smallint(1) NOT NULL DEFAULT 1;
-- SmartTEF receipts (job 133, SmartTEFGetStatus.RecuperaCarteira): the treasury wallet of a card
-- payment, found by TEF institution, modality and condition, and installments, through the
-- wallet's TEF links or its own TEF columns; only active wallets, and a wallet due by emission
-- date (tipovencimento 7, dtemissao 1) only for days between prazo and vencimento.
ALTER TABLE carteiras
  ADD COLUMN IF NOT EXISTS ativo int(1) NOT NULL DEFAULT 1,
  ADD COLUMN IF NOT EXISTS dtemissao int(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS prazo int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS vencimento int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS instituicaotef int(6) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS modalidadetef int(2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS modalidadetefcond int(2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS parcelastef int(2) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS carteiras_tef (
  cod_carteira int(6) NOT NULL DEFAULT 0,
  emp_carteira int(4) NOT NULL DEFAULT 0,
  instituicaotef int(6) NOT NULL DEFAULT 0,
  modalidadetef int(2) NOT NULL DEFAULT 0,
  modalidadetefcond int(2) NOT NULL DEFAULT 0,
  parcelastef int(2) NOT NULL DEFAULT 0,
  KEY (cod_carteira, emp_carteira)
);
-- AntecipeHoje (job 124), an advanced title (ANTECIPADO): the bank's advance supplier, the payable
-- columns the split copies to the new title and closes on the original, and the new title's cost
-- splits and inclusion record (its fees and apportionment are in 033_monitor_restantes.sql).
ALTER TABLE cg2
  ADD COLUMN IF NOT EXISTS cg2_banco_numero int(4) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg2_banco_antecipacao smallint(1) NOT NULL DEFAULT 0;
ALTER TABLE fn2
  ADD COLUMN IF NOT EXISTS fn2_parc int(3) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg2_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_tipo varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fnb_cod varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_doc varchar(30) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_emis date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_vencreal date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_valor decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_impcheq smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg6_cod bigint(20) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg6_agen varchar(10) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg6_nconta varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cg6_ncheq varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_hist varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_motivo varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS esj_num int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_saldo decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_vdesc decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_vmulta decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_vjuros decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_vcorrec decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_vliquido decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_nborde int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_conta varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_gera smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_num int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_serie varchar(3) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cmd_modelo varchar(2) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn2_ciac smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_online smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_clfluxo varchar(20) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS cm7_num int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_portador int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_dtcheque datetime NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS cc_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_marcado smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS echq_num int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_boleto smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS tes_num bigint(20) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_dtdigitacao date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_conciliado smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cm11_num bigint(20) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_area int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_dtent date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_importado smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_dtimportacao datetime NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn2_exportado smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_num2 int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_manual smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS copag int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_autpag smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_valchequeTerc decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS tes_carteira int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_user int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_databloq date NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS fn6_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_aglutinado smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_controleimp smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS controle int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS controle_fn2 bigint(20) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS controle_empresa int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_multabaixa decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_descbaixa decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_jurosbaixa decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_provisao smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_glfiscal smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_exportado2 smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_usuarioinclusao int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_usuariobaixa int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_barras varchar(60) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn7_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS ctb_integracontab smallint(1) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_descfunrural decimal(16,2) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cg2_cod_cmd int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS cmd_emissao datetime NULL DEFAULT NULL,
  ADD COLUMN IF NOT EXISTS controle_fn2_emp int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_hist2 varchar(255) NOT NULL DEFAULT '',
  ADD COLUMN IF NOT EXISTS fn8_cod int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_origem int(11) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_id_origem bigint(20) NOT NULL DEFAULT 0,
  ADD COLUMN IF NOT EXISTS fn2_rateio smallint(1) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS fn2_rateio_empresa (
  fn2_num int(11) NOT NULL DEFAULT 0,
  fn2_empresa int(11) NOT NULL DEFAULT 0,
  emp_rateio int(11) NOT NULL DEFAULT 0,
  valor decimal(16,2) NOT NULL DEFAULT 0,
  fn2_valor_perc decimal(10,3) NOT NULL DEFAULT 0,
  id_vinculacao int(11) NOT NULL DEFAULT 0,
  KEY (fn2_num, fn2_empresa)
);
CREATE TABLE IF NOT EXISTS fn2_rateio_centrocusto (
  fn2_num int(11) NOT NULL DEFAULT 0,
  fn2_empresa int(11) NOT NULL DEFAULT 0,
  cc_cod int(11) NOT NULL DEFAULT 0,
  valor decimal(16,2) NOT NULL DEFAULT 0,
  fn2_valor_perc decimal(10,3) NOT NULL DEFAULT 0,
  emp_rateio int(11) NOT NULL DEFAULT 0,
  id_vinculacao int(11) NOT NULL DEFAULT 0,
  KEY (fn2_num, fn2_empresa)
);
CREATE TABLE IF NOT EXISTS fn2_aux (
  fn2_num int(11) NOT NULL DEFAULT 0,
  fn2_empresa int(11) NOT NULL DEFAULT 0,
  datahora_inclusao datetime NULL DEFAULT NULL,
  usuario_inclusao int(11) NOT NULL DEFAULT 0,
  PRIMARY KEY (fn2_num, fn2_empresa)
);
