-- CydeRoEntities: faixas de inutilização (CydeRoFxInut). As tabelas mensais cyderoMMyy_arqs
-- (CydeRoArqs) são criadas pelo programa quando o mês começa.
CREATE TABLE IF NOT EXISTS cydero_fxinut (
  id INT(10) NOT NULL AUTO_INCREMENT,
  Data DATE,
  Caixa INT(3) NOT NULL DEFAULT 0,
  Serie INT(3) NOT NULL DEFAULT 0,
  Filial INT(3) NOT NULL DEFAULT 0,
  NumINI INT(9) NOT NULL DEFAULT 0,
  NumFIM INT(9) NOT NULL DEFAULT 0,
  nProt VARCHAR(30) NULL DEFAULT NULL,
  XMLNFCE_INUT LONGTEXT NULL DEFAULT NULL,
  mes_salto VARCHAR(10) NULL DEFAULT NULL,
  PRIMARY KEY (id),
  INDEX IDX_O1 (id, Serie, Caixa, Data)
);

-- ZenriVan: cadastro das integrações (IntegracaoRepository, Integracao<T>; também lido pelo
-- monitor). As filas, controles e logs de transação de cada integração são criados pelo
-- próprio ZenriVan (CREATE TABLE IF NOT EXISTS) na primeira vez em que são usados.
CREATE TABLE IF NOT EXISTS integracao (
  id INT(11) NOT NULL AUTO_INCREMENT,
  dtimplantacao DATE NULL DEFAULT NULL,
  nome_integracao VARCHAR(50) NOT NULL DEFAULT '',
  filial INT(11) NOT NULL DEFAULT 0,
  id_integracao INT(11) NOT NULL DEFAULT 0,
  base_url VARCHAR(255) NOT NULL DEFAULT '',
  habilitado TINYINT(1) NOT NULL DEFAULT 0,
  client_id VARCHAR(255) NOT NULL DEFAULT '',
  client_secret VARCHAR(255) NOT NULL DEFAULT '',
  token TEXT NULL,
  username VARCHAR(100) NOT NULL DEFAULT '',
  pwd VARCHAR(100) NOT NULL DEFAULT '',
  versao VARCHAR(10) NOT NULL DEFAULT '',
  observacao TEXT NULL,
  PRIMARY KEY (id),
  UNIQUE KEY uk_integracao (nome_integracao, filial, versao)
);

-- Filial 1: as APIs de fidelidade apontam para esta máquina (um serviço local em 127.0.0.1:18080).
-- As credenciais ficam vazias: são preenchidas no cadastro da loja.
INSERT IGNORE INTO integracao (dtimplantacao, nome_integracao, filial, id_integracao, base_url, habilitado, token, versao) VALUES
  (CURRENT_DATE, 'CRESCEVENDAS', 1, 17, 'http://127.0.0.1:18080/crescevendas/', 1, '', '2'),
  (CURRENT_DATE, 'IDEVER', 1, 16, 'http://127.0.0.1:18080/idever/', 1, '', '1'),
  (CURRENT_DATE, 'MERCAFACIL', 1, 10, 'http://127.0.0.1:18080/mercafacil/', 1, '', '2.2');
