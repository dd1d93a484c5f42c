-- DorveTo routes (after 020_dorveto.sql): ERP tables the PDV query routes read.
-- Columns as the code reads them. logerro is created by the code (012).

-- receivables (api/TitulosCliente)
CREATE TABLE IF NOT EXISTS fn1 (fn1_num bigint NOT NULL DEFAULT 0, fn1_empresa int NOT NULL DEFAULT 0, PRIMARY KEY (fn1_num, fn1_empresa));
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS cg1_cod bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_doc varchar(30) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_tipo varchar(10) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_parc int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_emissao date NULL;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_venc date NULL;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_vencreal date NULL;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_valor decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fa7_vdesc decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_desconto decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_multa decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_juros decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_vmulta decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_multabaixa decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_recto decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_dtbaixa date NULL;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_hist varchar(255) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_hist2 varchar(255) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_motivo varchar(255) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fn1_clfluxo varchar(20) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fnb_cod varchar(20) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS cg1_contato int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS cc_cod int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS cg6_cod bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS tes_num bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS tes_carteira int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fa7_num bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS pv1_cod bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS fatura int NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS fn1_fn2 (fnx_num bigint NOT NULL DEFAULT 0, fnx_empresa int NOT NULL DEFAULT 0, num_titulo bigint NOT NULL DEFAULT 0, KEY (fnx_num, fnx_empresa));
CREATE TABLE IF NOT EXISTS fn1_aux (fn1_num bigint NOT NULL DEFAULT 0, fn1_empresa int NOT NULL DEFAULT 0, KEY (fn1_num, fn1_empresa));
CREATE TABLE IF NOT EXISTS st_tipotitulo (tab_cod varchar(10) NOT NULL, tab_desc varchar(60) NOT NULL DEFAULT '', PRIMARY KEY (tab_cod));

-- open orders (api/ConsultaPedido): order, customer, payment terms
CREATE TABLE IF NOT EXISTS cg1 (cg1_cod bigint NOT NULL, PRIMARY KEY (cg1_cod));
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_nome varchar(100) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_cgc varchar(20) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_senha varchar(20) NOT NULL DEFAULT '';
CREATE TABLE IF NOT EXISTS fn4 (fn4_cod int NOT NULL, fn4_desc varchar(60) NOT NULL DEFAULT '', PRIMARY KEY (fn4_cod));
CREATE TABLE IF NOT EXISTS pv1 (pv1_cod int NOT NULL, pv1_empresa int NOT NULL DEFAULT 0, PRIMARY KEY (pv1_cod, pv1_empresa));
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_prevenda int NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_dav int NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_tipo int NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_status varchar(20) NOT NULL DEFAULT '';
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_data varchar(10) NOT NULL DEFAULT '';
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_dtentrega varchar(10) NOT NULL DEFAULT '';
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_total decimal(16,2) NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS pv1_obs varchar(255) NOT NULL DEFAULT '';
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS cg1_cod bigint NOT NULL DEFAULT 0;
ALTER TABLE pv1 ADD COLUMN IF NOT EXISTS fn4_cod int NOT NULL DEFAULT 0;
ALTER TABLE empresa ADD COLUMN IF NOT EXISTS emp_id varchar(20) NOT NULL DEFAULT '';

-- PDV log requests (api/PdvLogs): columns the monitor's migration adds (016 Scripts)
ALTER TABLE wslinear_processamento ADD COLUMN IF NOT EXISTS pdv_logs_procs varchar(150) NULL DEFAULT '';
ALTER TABLE wslinear_processamento ADD COLUMN IF NOT EXISTS email_destinatario varchar(200) NULL DEFAULT '';

-- collector import (api/importacaocoletor): the column order is the one the grouped insert fills
CREATE TABLE IF NOT EXISTS coletor_produto (codigo bigint NOT NULL DEFAULT 0, codBarra varchar(20) NOT NULL DEFAULT '', Quantidade decimal(16,3) NOT NULL DEFAULT 0, valor decimal(16,4) NOT NULL DEFAULT 0, Usuario int NOT NULL DEFAULT 0, DataDigitacao datetime NULL, Filial int NOT NULL DEFAULT 0, Importado int NOT NULL DEFAULT 0, motivocoleta_id int NOT NULL DEFAULT 0, es1_cod bigint NOT NULL DEFAULT 0, id int NOT NULL AUTO_INCREMENT, PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS st_motivocoleta (tab_cod int NOT NULL AUTO_INCREMENT, tab_desc varchar(60) NOT NULL DEFAULT '', tab_exibegiro int NOT NULL DEFAULT 0, PRIMARY KEY (tab_cod));

-- concentrator and printing queues (api/etiqueta, api/printernet)
CREATE TABLE IF NOT EXISTS filaetiquetas (id bigint NOT NULL AUTO_INCREMENT, es1_cod bigint NOT NULL DEFAULT 0, filial int NOT NULL DEFAULT 0, texto longtext NULL, datahoralog datetime NULL, impresso tinyint NOT NULL DEFAULT 0, impressora int NOT NULL DEFAULT 0, etiqueta int NOT NULL DEFAULT 0, PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS impressora_de_etiqueta (id bigint NOT NULL AUTO_INCREMENT, descricao varchar(60) NOT NULL DEFAULT '', porta varchar(60) NOT NULL DEFAULT '', PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS filarelatorios (id bigint NOT NULL AUTO_INCREMENT, datahoralog datetime NULL, userlog int NOT NULL DEFAULT 0, impressora varchar(100) NOT NULL DEFAULT '', arquivo longblob NULL, nomearquivo varchar(255) NOT NULL DEFAULT '', statusimpressao int NOT NULL DEFAULT 0, PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS impressora_de_relatorio (id int NOT NULL AUTO_INCREMENT, hostnamemaquina varchar(100) NOT NULL DEFAULT '', nomeimpressora varchar(100) NOT NULL DEFAULT '', ativo tinyint NOT NULL DEFAULT 1, descricao varchar(100) NOT NULL DEFAULT '', ultimostatus varchar(100) NOT NULL DEFAULT '', PRIMARY KEY (id));

-- integration rows as the WSLinear reads them (GED, CupomVerde, Bonds: RenneTra.Integracao)
ALTER TABLE integracao ADD COLUMN IF NOT EXISTS alias varchar(60) NOT NULL DEFAULT '';
ALTER TABLE integracao ADD COLUMN IF NOT EXISTS cnpjMatriz varchar(20) NOT NULL DEFAULT '';

-- receivables payment (POST api/TitulosCliente): settled and split titles, extra fee, payment record, customer release
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS caixa varchar(3) NOT NULL DEFAULT '';
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS operador int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS controle int NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS controle_fn1 bigint NOT NULL DEFAULT 0;
ALTER TABLE fn1 ADD COLUMN IF NOT EXISTS controle_fn1_emp int NOT NULL DEFAULT 0;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS datahora_inclusao datetime NULL;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS usuario_inclusao int NOT NULL DEFAULT 0;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS datahora_baixa datetime NULL;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS operador_baixa int NOT NULL DEFAULT 0;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS caixa_baixa int NOT NULL DEFAULT 0;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS codfin_baixa int NOT NULL DEFAULT 0;
ALTER TABLE fn1_aux ADD COLUMN IF NOT EXISTS nomefin_baixa varchar(60) NOT NULL DEFAULT '';
CREATE TABLE IF NOT EXISTS fn1_taxaextra (fn1_num bigint NOT NULL DEFAULT 0, fn1_empresa int NOT NULL DEFAULT 0, cod_taxa varchar(10) NOT NULL DEFAULT '', vlr_taxa decimal(16,2) NOT NULL DEFAULT 0, per_taxa decimal(10,3) NOT NULL DEFAULT 0, aplicado_na_baixa int NOT NULL DEFAULT 0, KEY (fn1_num, fn1_empresa));
ALTER TABLE finalizadoras ADD COLUMN IF NOT EXISTS empresa int NOT NULL DEFAULT 999;
ALTER TABLE finalizadoras ADD COLUMN IF NOT EXISTS nome varchar(60) NOT NULL DEFAULT '';
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_ativo int NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS cg1_bloqueio (cg1_cod bigint NOT NULL DEFAULT 0, data date NULL, tipo int NOT NULL DEFAULT 0, motivo varchar(255) NOT NULL DEFAULT '', KEY (cg1_cod));

-- centralized PDV loads (api/cargacentralizada)
CREATE TABLE IF NOT EXISTS carga_pdv (controle bigint NOT NULL AUTO_INCREMENT, emp_codigo int NOT NULL DEFAULT 0, status int NOT NULL DEFAULT 0, tipo_carga int NOT NULL DEFAULT 0, caixas_envio varchar(255) NOT NULL DEFAULT '', arquivo_nome varchar(255) NOT NULL DEFAULT '', arquivo longblob NULL, arquivo_hash varchar(64) NOT NULL DEFAULT '', arquivo_tamanho int unsigned NOT NULL DEFAULT 0, data_hora_carga datetime NULL, data_hora_cadastro datetime NULL, mensagem varchar(255) NOT NULL DEFAULT '', PRIMARY KEY (controle));
CREATE TABLE IF NOT EXISTS carga_pdv_concentradores (emp_codigo int NOT NULL, data_hora_ultimo_processamento datetime NULL, PRIMARY KEY (emp_codigo));

-- file integrations of the concentrator (api/integracaoarquivo)
CREATE TABLE IF NOT EXISTS integracao_arquivos (id int NOT NULL AUTO_INCREMENT, descricao varchar(100) NOT NULL DEFAULT '', extensao varchar(20) NOT NULL DEFAULT '', ativo tinyint(1) NOT NULL DEFAULT 1, PRIMARY KEY (id));
CREATE TABLE IF NOT EXISTS integracao_arquivos_diretorios (id_integracao_arquivos int NOT NULL DEFAULT 0, filial int NOT NULL DEFAULT 0, diretorio varchar(255) NOT NULL DEFAULT '', tipodiretorio int NOT NULL DEFAULT 0, extensao varchar(20) NOT NULL DEFAULT '', KEY (id_integracao_arquivos, filial));
CREATE TABLE IF NOT EXISTS integracao_arquivos_itens (id bigint NOT NULL AUTO_INCREMENT, filial int NOT NULL DEFAULT 0, id_integracao_arquivos int NOT NULL DEFAULT 0, nomearquivo varchar(255) NOT NULL DEFAULT '', arquivo longblob NULL, tipodiretorio int NOT NULL DEFAULT 0, hasharquivo varchar(64) NOT NULL DEFAULT '', erro varchar(255) NOT NULL DEFAULT '', status tinyint(1) NOT NULL DEFAULT 0, datahoralog datetime NULL, PRIMARY KEY (id));
-- Ativo and Status are read as bool: tinyint(1) (also in a database made before)
ALTER TABLE integracao_arquivos MODIFY ativo tinyint(1) NOT NULL DEFAULT 1;
ALTER TABLE integracao_arquivos_itens MODIFY status tinyint(1) NOT NULL DEFAULT 0;

-- loyalty points (ConsultasSG SG_FIDELIDADE_*)
ALTER TABLE cg1 ADD COLUMN IF NOT EXISTS cg1_fdlpontos decimal(16,2) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS fidelidade (fdl_cod int NOT NULL DEFAULT 0, fdl_empresa int NOT NULL DEFAULT 0, cg1_cod bigint NOT NULL DEFAULT 0, fdl_data date NULL, fdl_pontos decimal(16,2) NOT NULL DEFAULT 0, fdl_pontoresto decimal(16,2) NOT NULL DEFAULT 0, fdl_ativo int NOT NULL DEFAULT 0, KEY (cg1_cod));
CREATE TABLE IF NOT EXISTS fidelidade_resgate (codresgate bigint NOT NULL DEFAULT 0, sequencial bigint NOT NULL DEFAULT 0, cg1_cod bigint NOT NULL DEFAULT 0, data date NULL, pontosresgate decimal(16,2) NOT NULL DEFAULT 0, codempresa int NOT NULL DEFAULT 0, KEY (cg1_cod));
CREATE TABLE IF NOT EXISTS fidelidade_resgateitens (rsg_cod bigint NOT NULL DEFAULT 0, cg1_cod bigint NOT NULL DEFAULT 0, prm_cod int NOT NULL DEFAULT 0, rsg_pontos decimal(16,2) NOT NULL DEFAULT 0, rsg_data date NULL, rsg_hora varchar(20) NOT NULL DEFAULT '', rsg_quant int NOT NULL DEFAULT 0, codresgate bigint NOT NULL DEFAULT 0, codempresa int NOT NULL DEFAULT 0, KEY (cg1_cod));
CREATE TABLE IF NOT EXISTS fidelidade_resgate_faixas (fdl_codigo int NOT NULL, fdl_descricao varchar(60) NOT NULL DEFAULT '', fdl_pontos decimal(16,2) NOT NULL DEFAULT 0, fdl_valor decimal(16,2) NOT NULL DEFAULT 0, fdl_ativo int NOT NULL DEFAULT 1, PRIMARY KEY (fdl_codigo));
CREATE TABLE IF NOT EXISTS fidelidade_resgate_faixas_filial (fdl_codigo int NOT NULL, fdl_empresa int NOT NULL, PRIMARY KEY (fdl_codigo, fdl_empresa));
