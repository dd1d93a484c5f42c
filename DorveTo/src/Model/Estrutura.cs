/*
 * Brings the web service's database schema up to date by running numbered migration steps against
 * a stored counter. ExecutarEstrutura reads the counter once and passes it by ref through four
 * range methods in ascending order. Each range method is a chain of if blocks, one per step
 * number, and each block ends with AddVersaoDB, which raises the counter and writes it back, so
 * one run walks from the stored number to the last step. The steps share only that counter, the
 * current month's table name and the static csql buffer. Any exception stops the walk and is
 * logged once at the top, and the stored counter stays at the step that failed, so the next run
 * starts there.
 */
using System;
using System.Linq;
using System.Threading;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using DorveTo.Seguranca;

namespace DorveTo.Model
{
#pragma warning disable CS0619 // Type or member is obsolete
    /// <summary>
    /// Holds one public entry point, four private range methods and a counter writer. The class is
    /// static, so every member is shared by all callers in the process, including the csql buffer.
    /// </summary>
    static class Estrutura
    {
        /// <summary>
        /// The attribute marks the method obsolete with a message that names a replacement setup
        /// routine, so callers compile with a warning, but the body still runs in full when called.
        /// Each call re-reads the stored counter. On a database whose counter has already passed
        /// the last step, no step block matches, and the call only repeats the permission
        /// registration at the end.
        /// </summary>
        [Obsolete("DESCONTINUADO - Utilize o LinearMonitor.Scripts.Setup()")]
        public static void ExecutarEstrutura()
        {
            //Alterar o código abaixo para fazer alterações na estrutura de banco do Web Service

            try
            {

                //------------------------------------------------------------
                //Verifica o ano/mês atual para atualizar as tabelas
                DateTime filtragem = DateTime.Now;
                // Builds the name of the monthly file table for the moment the method runs: the
                // literal prefix, the two-digit month, the two-digit year, then the suffix. This
                // is the same shape as the fixed table names written out in the steps. Steps that
                // use NomeTabela therefore change only the current month's table, and which table
                // that is depends on the month in which a given database reaches the step.
                string NomeTabela = "wslinear" + (filtragem.ToString("MMyy")) + "_arqs";
                // Reads the stored step counter through DBHelper.LerNome and converts it with
                // Convert.ToInt32. A null result converts to 0 and starts at step 0. An empty or
                // non-numeric string makes Convert throw FormatException, which lands in the catch
                // below, so no step runs. The value read is the number of the next step to run,
                // because AddVersaoDB increments the counter before it stores it.
                int iVersaoWS = Convert.ToInt32(DBHelper.LerNome("versao", "1=1", "versao_wslinear", "N"));

                // The four range calls share one ref counter and must stay in this order. Each
                // method only handles step numbers inside its own range and only moves upward, so
                // a single run can reach the end only because each method starts where the
                // previous one stopped. For example, a stored 19 runs steps 19 and 20 here and
                // leaves the counter at 21, and the next call then continues at 21.
                ExecutarEstrutura_0a20(NomeTabela, ref iVersaoWS);
                // Picks up whatever the previous call left. A counter below 21 is not possible
                // here unless the previous call threw, and a counter of 41 or more passes straight
                // through because no block in this method matches.
                ExecutarEstrutura_21a40(NomeTabela, ref iVersaoWS);
                // If this call came after the 61 to 80 call, a database at step 41 would stop at
                // 61 for this run and need a second run to reach the later steps. The present
                // order lets one run cover everything.
                ExecutarEstrutura_41a60(NomeTabela, ref iVersaoWS);
                // This is the last range. Its final block leaves the counter at 75, and no block
                // in any of the four methods matches that number, so later runs find nothing to
                // do.
                ExecutarEstrutura_61a80(NomeTabela, ref iVersaoWS);

                // Reached only when all four range calls return without throwing; a failure in any
                // step skips it for this run. It runs on every such call, including calls where no
                // step block matched, and always after the step blocks have finished.
                PermissoesHelper.CadastrarPermissoes();
                //-------------------------------------------------------------

            }
            catch (Exception ex)
            {

                // Swallows every exception after logging its message and stack trace, so the
                // caller sees a normal return and cannot tell that the schema is behind. The
                // database counter still holds the number of the step that threw. The next call
                // re-runs that whole block from its first statement, including any statements that
                // had already succeeded before the failure.
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "Estrutura", "ExecutarEstrutura");

            }
        }

        /// <summary>
        /// Statement buffer used only by the blocks in ExecutarEstrutura_61a80. Each block
        /// overwrites it or appends to it, then passes it to BaseModel.ExecutaQuery. Because it is
        /// static, it outlives the call and keeps the last statement built; no block reads a value
        /// left by an earlier block without first assigning it.
        /// </summary>
        private static string csql = "";

        /// <summary>
        /// Handles steps 61 to 74. It tests the counter once per block in ascending order. Because
        /// each matching block raises the counter by one through AddVersaoDB, entering at 61 runs
        /// every block down to 74 in a single call, while entering at 70 skips the blocks for 61 to
        /// 69.
        /// </summary>
        private static void ExecutarEstrutura_61a80(string NomeTabela, ref int iVersaoWS)
        {
            // The catch below only rethrows with a bare throw, which keeps the original stack
            // trace. The exception reaches the logging catch in ExecutarEstrutura unchanged, and
            // no AddVersaoDB after the failing statement runs.
            try
            {
                // Step 61 creates the table of return codes, fills it with eight rows, and then
                // adds two matching columns to wslinear_restricoes. The CREATE must run before the
                // inserts because they write into the new table.
                if (iVersaoWS == 61)
                {
                    // cod_block is the primary key, so each code can appear only once, and a
                    // second insert with a code already present is refused by the database.
                    // desc_block allows 500 characters, which is enough for the longest message
                    // inserted below.
                    csql = "create table if not exists wslinear_restricoes_retornos(";
                    csql += "cod_block int(5) not null default 0,";
                    csql += "desc_block varchar(500) not null default '',";
                    csql += "bloqueio int(1) not null default 0,";
                    // The storage engine is not fixed here. It is appended from
                    // EvneNex.Repositorio.Ini.Engine at run time, as in every CREATE TABLE in this
                    // class that names an engine.
                    csql += "dias_aviso int(5) not null default 0, PRIMARY KEY(cod_block))  engine=" + EvneNex.Repositorio.Ini.Engine;
                    // The finished CREATE runs here, and the row inserts below start only after it
                    // returns.
                    BaseModel.ExecutaQuery(csql, true, true);

                    // Shared prefix for the eight inserts. Each statement is this text followed by
                    // the code, the quoted message and a trailing comma; the next line then adds
                    // the bloqueio and dias_aviso values and the closing parenthesis. For code
                    // 213, the final statement ends with 213, the quoted text, then 2, 0 and the
                    // closing parenthesis.
                    var sqlFixed = "insert into wslinear_restricoes_retornos(" +
                                   "cod_block, desc_block, bloqueio, dias_aviso) values(";
                    
                    #region Implantando Códigos de Erro por Botões

                    //NFCE Denegda
                    csql = sqlFixed + "203,'Emitente não habilitado para emissão de NFC-e. Como resolver: Entre em contato com a contabilidade e solicite a verificação do registro de sua empresa junto a SEFAZ.',";
                    // The first of the two numbers is bloqueio. Across the eight rows it is either
                    // 1 or 2, and dias_aviso is 0 in every row.
                    csql += "1,0)";
                    // Each insert runs at once. If a later row fails, the earlier rows stay in the
                    // table while the counter stays at 61, so a re-run meets those codes again
                    // under the primary key.
                    BaseModel.ExecutaQuery(csql, true, true);

                    //CNPJ Informado no XML difere do Emitente Cert. Digital
                    csql = sqlFixed + "213, 'CNPJ do XML difere do CNPJ do Certificado Digital. Como resolver: Realize carga de produtos da filial correta para os PDVs.',";
                    // The message is wrapped in single quotes inside the SQL text, so it cannot
                    // contain a single quote of its own; none of the eight messages does.
                    csql += "2,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    //IrregularidadeFiscalEmitente
                    csql = sqlFixed + "301,'Uso Denegado, Irregularidade fiscal do emitente. Como resolver: Entre em contato com a contabilidade e solicite a verificação da situação de sua empresa junto a SEFAZ.',";
                    csql += "1,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    //CSC ou IDToken Inválido
                    csql = sqlFixed + "464,'CSC ou IDToken inválido. Como resolver: Verifique se o cadastro do CSC ou IDToken estão examente iguais ao fornecido pela SEFAZ.',";
                    csql += "2,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    //Data emissão anterior a Data Credenciam ou anter a abertura empresa
                    csql = sqlFixed + "479,'Data de Emissão anterior a data de credenciamento ou anterior a Data de Abertura do estabelecimento. Não é possível emitir NFCe antes da data de crendenciamento de sua empresa. Como Resolver: Verifique com a contabilidade sobre o credenciamento de sua empresa para realização das emissões de NFCe.',";
                    csql += "1,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    //Enespecirante não habilitado para emissão Nota
                    csql = sqlFixed + "781,'Emissor não habilitado para emissão da NFC-e. Como resolver: Verifique com a contabilidade sobre o credenciamento de sua empresa para realização das emissões de NFCe',";
                    csql += "1,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    //RejeicaoAPP
                    csql = sqlFixed + "9007,'Certificado Digital - Inválido ou não inserido. Como resolver: Verifique no retaguarda a situação do certificado digital e sua devida configuração.',";
                    csql += "2,0)";
                    // Codes 9007 and 9008 are stored exactly like the six lower codes, both with
                    // bloqueio 2 and dias_aviso 0.
                    BaseModel.ExecutaQuery(csql, true, true);

                    csql = sqlFixed + "9008,'Certificado Digital - Expirado. Como resolver: Providencie a solicitação de um novo certificado junto a sua contabilidade.',";
                    csql += "2,0)";
                    BaseModel.ExecutaQuery(csql, true, true);

                    // Adds the same two settings columns to wslinear_restricoes, the per-empresa
                    // table created in step 48 and repeated in steps 51 and 59. Both default to 0,
                    // so existing rows get values without a separate update.
                    csql = "alter table wslinear_restricoes add bloqueio int(1) not null default 0";
                    BaseModel.ExecutaQuery(csql, true, true);
                    csql = "alter table wslinear_restricoes add dias_aviso int(5) not null default 0";
                    BaseModel.ExecutaQuery(csql, true, true);

                    #endregion

                    // Advances to 62 and stores it, so the next check matches within this same
                    // call.
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 62)
                {
                    // Step 62 widens desc_block in wslinear_restricoes from the 250 characters it
                    // was created with to 500, the same width as the return-code table built in
                    // step 61. Existing text is kept, and the NOT NULL and empty default are
                    // restated because MODIFY replaces the whole column definition.
                    csql = "alter table wslinear_restricoes modify column desc_block varchar(500) not null default ''";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 63)
                {
                    // Step 63 adds proc_habilitados as semicolon-separated text with an empty
                    // default, so every existing row starts out as an empty string before the
                    // update below.
                    csql = "alter table wslinear_configuracoes add proc_habilitados varchar(250) not null default ''";
                    BaseModel.ExecutaQuery(csql, true, true);

                    // Writes the numbers 1 through 17 as one 41-character list, but only into rows
                    // that are still empty and have habilitado = 1. A row with any other
                    // habilitado value keeps the empty default, and a row that already holds a
                    // list is not touched.
                    csql = "update wslinear_configuracoes set proc_habilitados = '1;2;3;4;5;6;7;8;9;10;11;12;13;14;15;16;17' where proc_habilitados = '' and habilitado = 1";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 64)
                {
                    //mes salto pois to zoado e nao consigo criar o campo com no saltamentos
                    csql = "alter table wslinear_fxinut add mes_salto varchar(10) null default null";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 65)
                {
                    //Criado para cadastrar váriaveis para ser usadas no Modulo do Transportador do Linear
                    csql = "CREATE TABLE if not exists `wstransportador_configuracoes` " +
                           "(`id` SMALLINT(1) UNSIGNED NOT NULL DEFAULT '1'," +
                            "`habilitado` SMALLINT(1) UNSIGNED NOT NULL DEFAULT '0'," +
                            "`identificador` VARCHAR(150) NOT NULL DEFAULT ''," +
                            "`habilitar_todos_pdvs` SMALLINT(1) UNSIGNED NOT NULL DEFAULT 0," +
                            "PRIMARY KEY (`id`)) " +
                            "engine=" + EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 66)
                {
                    //Tabela usadas para o apago da Integraçãomde Pagamento
                    //Shipay
                    csql = "CREATE TABLE `shipay_auth_tokens` (`loja` INT(11) NOT NULL, `caixa` VARCHAR(5) NOT NULL, `acess_token` MEDIUMTEXT NULL," +
                           "`refresh_token` MEDIUMTEXT NULL," +
                           "`expiration_date` DATETIME NULL DEFAULT NULL," +
                           "PRIMARY KEY (`caixa`, `loja`)) " +
                            "COLLATE = 'latin1_swedish_ci' ENGINE = " + EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    // The second token table is keyed by id alone, and its token columns are
                    // capped at 450 characters, while the first table stores tokens as MEDIUMTEXT.
                    csql = "CREATE TABLE `shipay_sysauth_tokens` ( `id` INT(11) NOT NULL, `acess_token` VARCHAR(450) NULL DEFAULT NULL, `refresh_token` VARCHAR(450) NULL DEFAULT NULL, PRIMARY KEY (`id`)) " +
                           "COLLATE='latin1_swedish_ci' ENGINE= " + EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 67)
                {
                    //Criar tabelas para envio dos QRCODES via WS
                    csql = "CREATE TABLE `servicos_webservices_nfce` (" +
                           "`id` INT(11) NOT NULL AUTO_INCREMENT," +
                           "`servico` VARCHAR(100) NULL DEFAULT NULL," +
                           "PRIMARY KEY(`id`)) " +
                           "COLLATE = 'latin1_swedish_ci' ENGINE = " + EvneNex.Repositorio.Ini.Engine + " AUTO_INCREMENT = 7";
                    BaseModel.ExecutaQuery(csql, true, true);

                    // The key spans autorizador, versao, modelo, ambiente and servico_id, so one
                    // url is held for each combination of those five values. The same service can
                    // therefore appear once for 4.00 and again for 3.10 under one autorizador.
                    // data_alteracao defaults to the current timestamp, so the rows below get
                    // their insert time without naming the column.
                    csql = "CREATE TABLE `webservices_nfce` (" +
                           "`autorizador` VARCHAR(4) NOT NULL DEFAULT ''," +
                           "`versao` DOUBLE(9,2) NOT NULL," +
                           "`modelo` VARCHAR(10) NOT NULL," +
                           "`ambiente` SMALLINT(1) NOT NULL," +
                           "`servico_id` INT(11) NOT NULL," +
                           "`url` VARCHAR(200) NOT NULL DEFAULT ''," +
                           "`data_alteracao` TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP," +
                           "PRIMARY KEY (`autorizador`, `versao`, `modelo`, `ambiente`, `servico_id`),INDEX `servico` (`servico_id`)) " +
                           "COLLATE='latin1_swedish_ci' ENGINE= " + EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    // urls_nfce is keyed by estado and ambiente, so each state has at most one row
                    // per ambiente value, and a second insert for the same pair is refused. Step
                    // 71 inserts into it without naming columns, so the column order here (estado,
                    // ambiente, url_qrcode, url_consulta) must not change.
                    csql = "CREATE TABLE `urls_nfce` (" +
                           "`estado` CHAR(2) NOT NULL, " +
                           "`ambiente` SMALLINT(1) NOT NULL, " +
                           "`url_qrcode` VARCHAR(200) NOT NULL DEFAULT '', " +
                           "`url_consulta` VARCHAR(200) NOT NULL DEFAULT '', " +
                           "PRIMARY KEY (`estado`, `ambiente`)) " +
                           "COLLATE='latin1_swedish_ci' ENGINE= "+ EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    // Fixed service ids 1 to 7. The servico_id values in the endpoint rows below
                    // line up with these names by number; for example, a row with servico_id 3
                    // belongs with the name inserted here under id 3. No foreign key is declared,
                    // so only the numbers keep the link.
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (1, 'NfeStatusServico');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (2, 'NfeInutilizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (3, 'NFeAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (4, 'NFeRetAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (5, 'RecepcaoEvento');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (6, 'NfeConsultaProtocolo');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `servicos_webservices_nfce` (`id`, `servico`) VALUES (7, 'NfeConsultaCadastro');", true, true);

                    // Each endpoint row sets modelo 65 and an ambiente of 2 or 1. This first run
                    // of rows uses ambiente 2 and is grouped by autorizador, with each
                    // autorizador's 4.00 rows before its other versao values. servico_id is
                    // written as a quoted string, and the database converts it for the INT column.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','3',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','4',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','2',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','6',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','1',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','5',65,2,4.00,'https://homnfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4');", true, true);
                    // The older AM rows use versao 3.00 for most services and 1.00 for service 5.
                    // This shows that one autorizador can hold rows for several versao values of
                    // the same service side by side, since versao is part of the key.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','3',65,2,3.00,'homnfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','4',65,2,3.00,'homnfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','2',65,2,3.00,'homnfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao2');", true, true);
                    // This row stores an empty url. The key still takes up the combination, so a
                    // lookup for it returns a row whose url holds nothing.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','6',65,2,3.00,'');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','1',65,2,3.00,'homnfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','5',65,2,1.00,'homnfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento');", true, true);
                    // The CE rows carry versao 3.10 only and include service 7, which only some of
                    // the autorizadores in this set have.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','3',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/NfeAutorizacao?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','4',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/NfeRetAutorizacao?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','2',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/NfeInutilizacao2?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','6',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/NfeConsulta2?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','1',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/NfeStatusServico2?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','7',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/CadConsultaCadastro2?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('CE','5',65,2,3.10,'https://nfceh.sefaz.ce.gov.br/nfce/services/RecepcaoEvento?WSDL');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','3',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','4',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','2',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','6',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeConsultaProtocolo4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','1',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','7',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','5',65,2,4.00,'https://homolog.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','3',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','4',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','2',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','6',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','1',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','7',65,2,3.10,'https://homolog.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl');", true, true);
                    // Within GO's 3.10 group, service 5 is stored as 1.00, the same pattern used
                    // for AM and SVRS. A reader that looks up service 5 by versao must ask for
                    // 1.00 to find it.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','5',65,2,1.00,'https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','3',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','4',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','2',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','6',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeConsulta4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','1',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','5',65,2,4.00,'https://homologacao.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','3',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','4',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','2',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','6',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeConsulta2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','1',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeStatusServico2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','5',65,2,3.10,'https://homologacao.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','3',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','4',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','2',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','6',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','1',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','7',65,2,4.00,'https://hom.nfe.sefaz.ms.gov.br/ws/CadConsultaCadastro4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','5',65,2,4.00,'https://hom.nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','3',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','4',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','2',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','6',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','1',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeStatusServico4');", true, true);
                    // MG's service 7 row carries an empty url, here and again in the ambiente 1
                    // group.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','7',65,2,4.00,'');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','5',65,2,4.00,'https://hnfce.fazenda.mg.gov.br/nfce/services/NFeRecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','3',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','4',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','2',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','6',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','1',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','7',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/CadConsultaCadastro4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','5',65,2,4.00,'https://homologacao.nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4');", true, true);
                    // These PR rows use versao 0 and form a group next to the 4.00 rows for the
                    // same services. Because versao is part of the key, they sit beside the 4.00
                    // rows instead of replacing them, and a reader must ask for versao 0 to get
                    // them.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','3',65,2,0,'https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeAutorizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','4',65,2,0,'https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeRetAutorizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','2',65,2,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeInutilizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','6',65,2,0,'https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeConsulta3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','1',65,2,0,'https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeStatusServico3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','5',65,2,0,'https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeRecepcaoEvento?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','3',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','4',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','2',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','6',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','1',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','5',65,2,4.00,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','3',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','4',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','2',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','6',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','1',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','5',65,2,3.10,'https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx');", true, true);
                    // SVRS is four characters long, the full width of the VARCHAR(4) autorizador
                    // column; a longer code would not fit that column.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','3',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','4',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','2',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','6',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','1',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','5',65,2,4.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','3',65,2,3.10,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','4',65,2,3.10,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','2',65,2,3.10,'https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','6',65,2,3.10,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','1',65,2,3.10,'https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','5',65,2,1.00,'https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','3',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','4',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','2',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeInutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','6',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeConsultaProtocolo4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','1',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','5',65,2,4.00,'https://homologacao.nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','3',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeautorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','4',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/nferetautorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','2',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','6',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeconsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','1',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/nfestatusservico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','5',65,2,3.10,'https://homologacao.nfce.fazenda.sp.gov.br/ws/recepcaoevento.asmx');", true, true);
                    // From here the rows repeat the autorizadores with ambiente 1: AM, GO, MT, MS,
                    // MG, PR, RS, SVRS and SP appear again, while CE appears only in the ambiente
                    // 2 group above.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','3',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','4',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','2',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','6',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','1',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','5',65,1,4.00,'https://nfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','3',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/NfeAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','4',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','2',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','6',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/NfeConsulta2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','1',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/NfeStatusServico2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','5',65,1,1.00,'https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento');", true, true);
                    // AM's ambiente 1 rows include service 7 at 3.10, which its ambiente 2 rows do
                    // not have.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('AM','7',65,1,3.10,'https://nfe.sefaz.am.gov.br/services2/services/cadconsultacadastro2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','3',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeAutorizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','4',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeRetAutorizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','2',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeInutilizacao4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','6',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeConsultaProtocolo4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','1',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeStatusServico4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','7',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','5',65,1,4.00,'https://nfe.sefaz.go.gov.br/nfe/services/NFeRecepcaoEvento4?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','3',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','4',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','2',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','6',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','1',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','7',65,1,3.10,'https://nfe.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('GO','5',65,1,1.00,'https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','3',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','4',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','2',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','6',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeConsulta4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','1',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','5',65,1,4.00,'https://nfce.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','3',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','4',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','2',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','6',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeConsulta2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','1',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/NfeStatusServico2?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MT','5',65,1,3.10,'https://nfce.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','3',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','4',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','2',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','6',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','1',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeStatusServico4');", true, true);
                    // MS service 7 points to a different host from the other MS rows of the same
                    // group. Each row's url is independent of the others, so the table does not
                    // require one host per autorizador.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','7',65,1,4.00,'https://nfe.sefaz.ms.gov.br/ws/CadConsultaCadastro4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','5',65,1,4.00,'https://nfce.sefaz.ms.gov.br/ws/NFeRecepcaoEvento4');", true, true);
                    // As with PR, MS ambiente 1 also keeps a versao 0 group next to its 4.00 rows,
                    // covering services 1 to 6 but not 7.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','3',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/NfeAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','4',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/NfeRetAutorizacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','2',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/NfeInutilizacao2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','6',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/NfeConsulta2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','1',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/NfeStatusServico2');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MS','5',65,1,0,'https://nfce.fazenda.ms.gov.br/producao/services2/RecepcaoEvento');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','3',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','4',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','2',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','6',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','1',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','7',65,1,4.00,'');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('MG','5',65,1,4.00,'https://nfce.fazenda.mg.gov.br/nfce/services/NFeRecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','3',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','4',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeRetAutorizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','2',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeInutilizacao4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','6',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeConsultaProtocolo4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','1',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeStatusServico4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','7',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/CadConsultaCadastro4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','5',65,1,4.00,'https://nfce.sefa.pr.gov.br/nfce/NFeRecepcaoEvento4');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','3',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeAutorizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','4',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeRetAutorizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','2',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeInutilizacao3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','6',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeConsulta3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','1',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeStatusServico3?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('PR','5',65,1,0,'https://nfce.fazenda.pr.gov.br/nfce/NFeRecepcaoEvento?wsdl');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','3',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','4',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','2',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','6',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','1',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','5',65,1,4.00,'https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','3',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','4',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','2',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','6',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','1',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('RS','5',65,1,3.10,'https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','3',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','4',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','2',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','6',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','1',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','5',65,1,4.00,'https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','3',65,1,3.10,'https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','4',65,1,3.10,'https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','2',65,1,3.10,'https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','6',65,1,3.10,'https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','1',65,1,3.10,'https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','5',65,1,1.00,'https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx');", true, true);
                    // This SVRS service 7 row, at versao 1.00, is the only service 7 row for SVRS
                    // in either ambiente group.
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SVRS','7',65,1,1.00,'https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','3',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','4',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeRetAutorizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','2',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeInutilizacao4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','6',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeConsultaProtocolo4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','1',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeStatusServico4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','5',65,1,4.00,'https://nfce.fazenda.sp.gov.br/ws/NFeRecepcaoEvento4.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','3',65,1,3.10,'https://nfce.fazenda.sp.gov.br/ws/NFeAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','4',65,1,3.10,'https://nfce.fazenda.sp.gov.br/ws/NFeRetAutorizacao.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','2',65,1,3.10,'https://nfce.fazenda.sp.gov.br/ws/NFeInutilizacao2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','6',65,1,3.10,'https://nfce.fazenda.sp.gov.br/ws/NFeConsulta2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','1',65,1,3.10,'https://nfce.fazenda.sp.gov.br/ws/NFeStatusServico2.asmx');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO webservices_nfce(autorizador,servico_id,modelo,ambiente,versao,url) VALUES ('SP','5',65,1,1.00,'https://nfce.epec.fazenda.sp.gov.br/EPECws/RecepcaoEPEC.asmx');", true, true);
                    // The QR code rows cover sixteen states for ambiente 1 and then the same
                    // sixteen for ambiente 2, and every url_qrcode value here ends with '?'. RN is
                    // added in step 69 and SE in step 71.
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('AL', 1, 'http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp?', 'http://www.sefaz.al.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('AM', 1, 'http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?', 'http://www.sefaz.am.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PE', 1, 'http://nfce.sefaz.pe.gov.br/nfce-web/consultarNFCe?', 'http://nfce.sefaz.pe.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('BA', 1, 'http://nfe.sefaz.ba.gov.br/servicos/nfce/qrcode.aspx?', 'http://app.sefaz.es.gov.br/ConsultaNFCe');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('DF', 1, 'http://www.fazenda.df.gov.br/nfce/qrcode?', 'http://www.fazenda.df.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('ES', 1, 'http://app.sefaz.es.gov.br/ConsultaNFCe?', 'www.sefaz.es.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('GO', 1, 'http://nfe.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe?', 'http://www.nfce.go.gov.br/post/ver/214344/consulta-nfce');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MG', 1, 'https://portalsped.fazenda.mg.gov.br/portalnfce/sistema/qrcode.xhtml?', 'https://portalsped.fazenda.mg.gov.br/portalnfce');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MS', 1, 'http://www.dfe.ms.gov.br/nfce/qrcode?', 'http://www.dfe.ms.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MT', 1, 'http://www.sefaz.mt.gov.br/nfce/consultanfce?', 'http://www.sefaz.mt.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PR', 1, 'http://www.fazenda.pr.gov.br/nfce/qrcode?', 'http://www.fazenda.pr.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('RJ', 1, 'http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?', 'www.fazenda.rj.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PB', 1, 'http://www.sefaz.pb.gov.br/nfce?', 'www.receita.pb.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PA', 1, 'https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/nfceForm.seam?', 'www.sefa.pa.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MA', 1, 'http://nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?', 'www.sefaz.ma.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('RS', 1, 'https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?', 'www.sefaz.rs.gov.br/nfce/consulta');", true, true);
                    // The ambiente 2 rows start here. For several states the url_qrcode is the
                    // same text as the ambiente 1 value, which the key allows because the estado
                    // and ambiente pair differs.
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('AL', 2, 'http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp?', 'http://www.sefaz.al.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('AM', 2, 'http://homnfce.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?', 'http://www.sefaz.am.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PE', 2, 'http://nfcehomolog.sefaz.pe.gov.br/nfce-web/consultarNFCe?', 'http://nfce.sefaz.pe.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('BA', 2, 'http://nfe.sefaz.ba.gov.br/servicos/nfce/qrcode.aspx?', 'http://app.sefaz.es.gov.br/ConsultaNFCe');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('DF', 2, 'http://dec.fazenda.df.gov.br/ConsultarNFCe.aspx?', 'http://www.fazenda.df.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('ES', 2, 'http://homologacao.sefaz.es.gov.br/ConsultaNFCe/qrcode.aspx?', 'www.sefaz.es.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('GO', 2, 'http://homolog.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe?', 'http://www.nfce.go.gov.br/post/ver/214413/consulta-nfc-e-homologacao');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MG', 2, 'https://portalsped.fazenda.mg.gov.br/portalnfce/sistema/qrcode.xhtml?', 'https://hportalsped.fazenda.mg.gov.br/portalnfce');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MS', 2, 'http://www.dfe.ms.gov.br/nfce/qrcode?', 'http://www.dfe.ms.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MT', 2, 'http://homologacao.sefaz.mt.gov.br/nfce/consultanfce?', 'http://www.sefaz.mt.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PR', 2, 'http://www.fazenda.pr.gov.br/nfce/qrcode?', 'http://www.fazenda.pr.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('RJ', 2, 'http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?', 'www.fazenda.rj.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PB', 2, 'http://www.sefaz.pb.gov.br/nfcehom?', 'www.receita.pb.gov.br/nfcehom');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('PA', 2, 'https://appnfc.sefa.pa.gov.br/portal-homologacao/view/consultas/nfce/nfceForm.seam?', 'www.sefa.pa.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('MA', 2, 'http://homologacao.sefaz.ma.gov.br/portal/consultarNFCe.jsp?', 'www.sefaz.ma.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES ('RS', 2, 'https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?', 'www.sefaz.rs.gov.br/nfce/consulta');", true, true);

                    // Stored only after every insert above has returned. A failure midway leaves
                    // the counter at 67, and a re-run starts again from the first CREATE of this
                    // block.
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 68)
                {
                    // Step 68 adds one row to st_integracoes with tab_cod 15 and tab_ativo 1,
                    // naming all four columns it fills.
                    BaseModel.ExecutaQuery("INSERT INTO `st_integracoes` (`tab_cod`, `tab_desc`, `tab_nome`, `tab_ativo`) VALUES (15, 'SITEF', 'SITEF', 1);", true, true);
                    AddVersaoDB(ref iVersaoWS);
                }
                if (iVersaoWS == 69)
                {
                    // Step 69 adds RN for both ambiente values, in the same column order as the
                    // state rows inserted in step 67.
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES('RN', 1, 'http://nfce.set.rn.gov.br/consultarNFCe.aspx?', 'www.set.rn.gov.br/nfce/consulta');", true, true);
                    BaseModel.ExecutaQuery("INSERT INTO `urls_nfce` (`estado`, `ambiente`, `url_qrcode`, `url_consulta`) VALUES('RN', 2, 'http://hom.nfce.set.rn.gov.br/consultarNFCe.aspx?', 'www.set.rn.gov.br/nfce/consulta');", true, true);
                    AddVersaoDB(ref iVersaoWS);
                }
                if (iVersaoWS == 70)
                {
                    // Step 70 repeats step 65's statement word for word. With IF NOT EXISTS it
                    // creates the table only on a database where it is still missing, and
                    // otherwise changes nothing, not even the column definitions.
                    csql = "CREATE TABLE if not exists `wstransportador_configuracoes` " +
                           "(`id` SMALLINT(1) UNSIGNED NOT NULL DEFAULT '1'," +
                            "`habilitado` SMALLINT(1) UNSIGNED NOT NULL DEFAULT '0'," +
                            "`identificador` VARCHAR(150) NOT NULL DEFAULT ''," +
                            "`habilitar_todos_pdvs` SMALLINT(1) UNSIGNED NOT NULL DEFAULT 0," +
                            "PRIMARY KEY (`id`)) " +
                            "engine=" + EvneNex.Repositorio.Ini.Engine;
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }
                if (iVersaoWS == 71)
                {
                    // Step 71 inserts SE without a column list, so the four values are matched by
                    // position to estado, ambiente, url_qrcode and url_consulta as created in step
                    // 67. Adding or reordering a column in urls_nfce would make these two
                    // statements fail or fill the wrong columns.
                    csql = "INSERT INTO `urls_nfce` VALUES ('SE', 1, 'http://www.nfce.se.gov.br/nfce/qrcode?', 'http://www.nfce.se.gov.br/nfce/consulta')";
                    BaseModel.ExecutaQuery(csql, true, true);

                    csql = "INSERT INTO `urls_nfce` VALUES ('SE', 2, 'http://www.hom.nfe.se.gov.br/nfce/qrcode?', 'http://www.hom.nfe.se.gov.br/nfce/consulta')";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 72)
                {
                    //Criado para adicionar as colunas necessárias para funcionar as alteraçãoes 
                    //na forma de pagar para o Controle de PSP Tef na hora da baixa

                    csql = "ALTER TABLE fn1_aux ADD COLUMN operador_baixa int(5) default 0;";
                    BaseModel.ExecutaQuery(csql, true, true);

                    // Util.CriarIndex takes the table, the column list and the index name, the
                    // order every call in this class follows; here the index has the same name as
                    // its column.
                    Util.CriarIndex("fn1_aux", "operador_baixa", "operador_baixa");

                    csql = "ALTER TABLE fn1_aux ADD COLUMN caixa_baixa int (5) default 0;";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 73)
                {
                    //Criado para ajustar a URL para consulta
                    //da NFCe em Área da Contribuinte no MT

                    csql = "UPDATE urls_nfce SET url_consulta = 'http://www.sefaz.mt.gov.br/nfce/consulta' where estado = 'MT'";
                    BaseModel.ExecutaQuery(csql, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 74)
                {
                    //CRIAÇÃO DA TABELA DE COMBUSTIVIES 

                    csql = "CREATE TABLE if not exists `es1_combustivel` ( ";
                    csql += "`es1_cod` INT(10) NOT NULL DEFAULT '0'," +
                        "`es1_empresa` SMALLINT(3) NOT NULL DEFAULT '1'," +
                        "`origem` SMALLINT(1) NOT NULL DEFAULT '0'," +
                        "`ibge` SMALLINT(3) NOT NULL DEFAULT '0'," +
                        "`percentual` DECIMAL(16,5) NOT NULL DEFAULT '0.00000'," +
                        "`umtrib` VARCHAR(2) NOT NULL DEFAULT ''," +
                        "`qtrib` DECIMAL(16,3) NOT NULL DEFAULT '0.000'," +
                        "`adremicms` DECIMAL(16,5) NOT NULL DEFAULT '0.00000'," +
                        "PRIMARY KEY (`es1_cod`, `es1_empresa`)," +
                        "INDEX `idx1` (`es1_cod`, `es1_empresa`))";

                    // Appends the collation and engine right after the closing parenthesis of the
                    // column list. The finished statement is one CREATE with IF NOT EXISTS, so a
                    // database that already has the table keeps it unchanged.
                    csql = csql + "COLLATE='latin1_swedish_ci' ENGINE=" + EvneNex.Repositorio.Ini.Engine + ";";
                    BaseModel.ExecutaQuery(csql, true, true);
                    // Leaves the counter at 75, which no block in any range method matches, so
                    // later calls stop here.
                    AddVersaoDB(ref iVersaoWS);
                }

            }

            catch (Exception)
            {
                // A bare throw keeps the original stack trace for the log written by
                // ExecutarEstrutura.
                throw;
            }
        }


        /// <summary>
        /// Handles steps 21 to 40, starting from the counter that the 0 to 20 method left. The
        /// blocks mix schema changes with data repairs on fixed monthly tables. Those names are
        /// written out, so each table must already exist for its statement to succeed.
        /// </summary>
        private static void ExecutarEstrutura_21a40(string NomeTabela, ref int iVersaoWS)
        {
            // The catch only rethrows, so any failure here skips the remaining blocks and the
            // later range methods in this run.
            try
            {
                if (iVersaoWS == 21)
                {
                    // Step 21 adds es1_beneficio with an empty default, so existing rows need no
                    // update.
                    BaseModel.ExecutaQuery("alter table es1 add es1_beneficio varchar(10) not null default ''", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 22)
                {
                    // Step 22 adds a zero-default flag column to cadecf_licenca and creates
                    // wslinear_cxlive keyed by caixa and loja, one row per pair. The same CREATE
                    // IF NOT EXISTS appears again in steps 29 and 47, where it does nothing if it
                    // succeeded here.
                    BaseModel.ExecutaQuery("alter table cadecf_licenca add atualizar_serialHD int(1) not null default 0", true, true);
                    BaseModel.ExecutaQuery("CREATE TABLE IF NOT EXISTS wslinear_cxlive (caixa int(3) not null default 0, loja int(3) not null default 0 ,  datahora TIMESTAMP, IpCaixa varchar(20), primary key(caixa,loja)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 23)
                {
                    // Step 23 marks rows in five fixed monthly tables. Any row whose status_arq is
                    // 0 or above 200 gets status_arq 5, wscstat 9999 and the text in wsxmotivo.
                    // For example, a row with status_arq 201 is rewritten, while one with 200 is
                    // left alone. Tables for other months are not touched.
                    BaseModel.ExecutaQuery("update wslinear0719_arqs set status_arq = 5, wscstat = 9999, wsxmotivo = 'Arquivo Inválido' where status_arq = 0 or status_arq > 200", true, true);
                    BaseModel.ExecutaQuery("update wslinear0819_arqs set status_arq = 5, wscstat = 9999, wsxmotivo = 'Arquivo Inválido' where status_arq = 0 or status_arq > 200", true, true);
                    BaseModel.ExecutaQuery("update wslinear0919_arqs set status_arq = 5, wscstat = 9999, wsxmotivo = 'Arquivo Inválido' where status_arq = 0 or status_arq > 200", true, true);
                    BaseModel.ExecutaQuery("update wslinear1019_arqs set status_arq = 5, wscstat = 9999, wsxmotivo = 'Arquivo Inválido' where status_arq = 0 or status_arq > 200", true, true);
                    BaseModel.ExecutaQuery("update wslinear1119_arqs set status_arq = 5, wscstat = 9999, wsxmotivo = 'Arquivo Inválido' where status_arq = 0 or status_arq > 200", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 24)
                {
                    // Step 24 copies data into datamov wherever datamov is still null in the same
                    // five tables. Rows where data is itself null stay null.
                    BaseModel.ExecutaQuery("update wslinear0719_arqs set datamov = data where datamov is null", true, true);
                    BaseModel.ExecutaQuery("update wslinear0819_arqs set datamov = data where datamov is null", true, true);
                    BaseModel.ExecutaQuery("update wslinear0919_arqs set datamov = data where datamov is null", true, true);
                    BaseModel.ExecutaQuery("update wslinear1019_arqs set datamov = data where datamov is null", true, true);
                    BaseModel.ExecutaQuery("update wslinear1119_arqs set datamov = data where datamov is null", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 25)
                {
                    // Step 25 adds nProt and XMLNFCE_INUT to wslinear_fxinut and AnoMes to
                    // wslinear_configuracoes, each text column with an empty default or no
                    // default.
                    BaseModel.ExecutaQuery("alter table wslinear_fxinut add nProt varchar(25) not null default ''", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_configuracoes add AnoMes varchar(10) not null default ''", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_fxinut add XMLNFCE_INUT Longtext", true, true);

                    // The six monthly tables are listed by name, one ALTER per column, so a table
                    // missing from this list never gets these three LONGTEXT columns from this
                    // step. Step 19 covers other tables in the same way.
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear0819_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0819_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0819_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear0919_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0919_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0919_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear1019_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1019_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1019_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear1119_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1119_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1119_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear1219_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1219_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1219_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    // logerro.versao becomes nullable text of up to 60 characters, and existing
                    // values are kept as they are.
                    BaseModel.ExecutaQuery("alter table logerro modify versao varchar(60) null default null", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 26)
                {
                    // Step 26 creates wslinear_processamento with an auto-increment id as primary
                    // key and zero defaults for the numeric fields. It then adds dhProcessamento
                    // in a separate ALTER, which works whether the table was created just now or
                    // already existed without the column.
                    BaseModel.ExecutaQuery("create table if not exists wslinear_processamento" +
                                           "(id int NOT NULL AUTO_INCREMENT, status int(1) not null default 0, loja int(3) not null default 0," +
                                           "data date default null, caixa int(4) not null default 0, serie int(3) not null default 0," +
                                           "num_nfce int(10) not null default 0, rv int(10) not null default 0," +
                                           "tipoproc int(1) not null default 0, situacao text(100), PRIMARY KEY(id)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    BaseModel.ExecutaQuery("alter table wslinear_processamento add dhProcessamento datetime default null", true, true);

                    // These four indexes are created with plain CREATE INDEX, so their names must
                    // not already exist on the table. Step 32 rebuilds the same names through
                    // Util.CriarIndex, and step 42 drops idx_ws01 to idx_ws18 and builds new ones
                    // under the same names.
                    BaseModel.ExecutaQuery("CREATE INDEX idx_ws01 on wslinear_processamento (data)", true, true);
                    BaseModel.ExecutaQuery("CREATE INDEX idx_ws02 on wslinear_processamento (data, loja)", true, true);
                    BaseModel.ExecutaQuery("CREATE INDEX idx_ws03 on wslinear_processamento (data, loja, caixa)", true, true);
                    BaseModel.ExecutaQuery("CREATE INDEX idx_ws04 on wslinear_processamento (data, loja, caixa, tipoproc)", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 27)
                {
                    // Step 27 only selects rows with wscstat 217 and tipo_arq 5. For example, such
                    // a row with status_arq 4 keeps 4 through the first branch, and one with
                    // status_arq 1 falls to ELSE and becomes 5. The same statement runs on six
                    // fixed tables.
                    BaseModel.ExecutaQuery("update wslinear0719_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);
                    BaseModel.ExecutaQuery("update wslinear0819_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);
                    BaseModel.ExecutaQuery("update wslinear0919_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);
                    BaseModel.ExecutaQuery("update wslinear1019_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);
                    BaseModel.ExecutaQuery("update wslinear1119_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);
                    BaseModel.ExecutaQuery("update wslinear1219_arqs ws set status_arq = CASE WHEN status_arq = 4 THEN 4 WHEN tipo_arq = 2 THEN 9 WHEN tipo_arq = 3 THEN 3 ELSE 5 END where wscstat = 217 and tipo_arq = 5", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 28)
                {
                    // Step 28 creates wslinear_processamento_dados, which has no key, to hold an
                    // executed flag, error text and a record count.
                    BaseModel.ExecutaQuery("create table if not exists wslinear_processamento_dados" +
                                           "(processamento_executado int(1) default 0," +
                                           "processamento_erro LONGTEXT," +
                                           "processamento_qtdregistros int default 0) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    // Pauses the thread for 300 milliseconds between creating the table and
                    // reading it back; the read starts only after the pause.
                    System.Threading.Thread.Sleep(300);

                    // The seed row, with a zero flag, empty error text and a zero count, is
                    // inserted only when LerNome returns an empty string for
                    // processamento_executado. If a row already gives a value, nothing is added.
                    if (DBHelper.LerNome("wslinear_processamento_dados", "1=1", "processamento_executado", "C") == "")
                    {
                        BaseModel.ExecutaQuery("insert into wslinear_processamento_dados(processamento_executado,processamento_erro,processamento_qtdregistros) values(0,'',0)", true, true);
                    }

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 29)
                {
                    // Step 29 repeats step 22's CREATE IF NOT EXISTS for wslinear_cxlive. Where
                    // step 22 succeeded, this leaves the table as it is.
                    BaseModel.ExecutaQuery("CREATE TABLE IF NOT EXISTS wslinear_cxlive (caixa int(3) not null default 0, loja int(3) not null default 0 ,  datahora TIMESTAMP, IpCaixa varchar(20), primary key(caixa,loja)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 30)
                {
                    // Steps 30 and 31 index the current month's table named by NomeTabela, not a
                    // fixed one. A database that reaches these steps in a different month indexes
                    // a different table, and other months' tables are left without these indexes.
                    Util.CriarIndex(NomeTabela, "loja,status_arq", "idx_ws11");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 31)
                {
                    // idx_ws12 leads with data, then loja and status_arq, so it serves filters
                    // that fix data first, while idx_ws11 serves filters on loja and status_arq
                    // without data.
                    Util.CriarIndex(NomeTabela, "data,loja,status_arq", "idx_ws12");

                    AddVersaoDB(ref iVersaoWS);
                }


                if (iVersaoWS == 32)
                {
                    // Step 32 changes dhProcessamento from DATETIME to DATE, which drops the time
                    // part of existing values, and adds horaProcessamento as a separate TIME
                    // column.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento modify column dhProcessamento DATE default null", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add horaProcessamento TIME default null", true, true);
                    // These eleven CriarIndex calls rebuild idx_ws01 to idx_ws04 under the names
                    // step 26 used and add idx_ws05 to idx_ws11. idx_ws05 to idx_ws08 mirror 01 to
                    // 04 with dhProcessamento in place of data, and idx_ws10 mirrors idx_ws09 in
                    // the same way.
                    Util.CriarIndex("wslinear_processamento", "data", "idx_ws01");
                    Util.CriarIndex("wslinear_processamento", "data, loja", "idx_ws02");
                    Util.CriarIndex("wslinear_processamento", "data, loja, caixa", "idx_ws03");
                    Util.CriarIndex("wslinear_processamento", "data, loja, caixa, tipoproc", "idx_ws04");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento", "idx_ws05");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja", "idx_ws06");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, caixa", "idx_ws07");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, caixa, tipoproc", "idx_ws08");
                    Util.CriarIndex("wslinear_processamento", "data, loja, tipoproc", "idx_ws09");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, tipoproc", "idx_ws10");
                    // idx_ws11 spans eight columns led by STATUS, so a query benefits from it only
                    // when it filters on STATUS first.
                    Util.CriarIndex("wslinear_processamento", "STATUS, loja, DATA, caixa, serie, num_nfce, rv, tipoproc", "idx_ws11");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 33)
                {
                    // Step 33 adds TipoExecucao and CodRej with default 0, then four indexes that
                    // pair data or dhProcessamento with loja and one of the new columns. The
                    // columns have to exist before the indexes, which is why the ALTERs come
                    // first.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add TipoExecucao INT(1) default 0", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add CodRej INT(4) default 0", true, true);

                    Util.CriarIndex("wslinear_processamento", "data, loja, TipoExecucao", "idx_ws12");
                    Util.CriarIndex("wslinear_processamento", "data, loja, codrej", "idx_ws13");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, TipoExecucao", "idx_ws14");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, codrej", "idx_ws15");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 34)
                {
                    // Step 34 adds processamento_id and processamento_descricao right after
                    // processamento_executado using AFTER. The update then labels step 28's seed
                    // row: any row still at processamento_id 0 becomes id 1. The insert adds id 2
                    // and takes column defaults for everything else.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento_dados add processamento_id INT(10) not null default 0 AFTER processamento_executado", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento_dados add processamento_descricao VARCHAR(100) default null AFTER processamento_id", true, true);
                    BaseModel.ExecutaQuery("update wslinear_processamento_dados set processamento_id = 1, processamento_descricao = 'Manutenção de Registros' where processamento_id = 0", true, true);
                    BaseModel.ExecutaQuery("insert into wslinear_processamento_dados(processamento_id,processamento_descricao) values (2,'Recriar XMLs Faltantes')", true, true);

                    // The two cadecf_faixa indexes share inicial and final as trailing columns and
                    // differ only in the second column, serie in one and caixa in the other.
                    Util.CriarIndex("cadecf_faixa", "filial,serie,inicial,final", "index2");
                    Util.CriarIndex("cadecf_faixa", "filial,caixa,inicial,final", "index3");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 35)
                {
                    // Step 35 adds two fa7_cupom indexes, where the second extends the first with
                    // fa7_status, and one index on logcancel.
                    Util.CriarIndex("fa7_cupom", "fa7_empresa, cupom, caixa, data", "NewIndex3");
                    Util.CriarIndex("fa7_cupom", "fa7_empresa, cupom, caixa, data, fa7_status", "NewIndex4");
                    Util.CriarIndex("logcancel", "cupom, data, caixa, empresa, tipo", "index2");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 36)
                {
                    // Step 36 asks Util.CriarChavePrimaria for a key on id of
                    // wslinear_processamento, the column that step 26 created as primary key.
                    Util.CriarChavePrimaria("wslinear_processamento", "id", "id");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 37)
                {
                    // Step 37 adds two indexes on the current month's table; idx_ws14 extends
                    // idx_ws13 by rv.
                    Util.CriarIndex(NomeTabela, "loja, data, caixa, serie, num_nfce", "idx_ws13");
                    Util.CriarIndex(NomeTabela, "loja, data, caixa, serie, num_nfce, rv", "idx_ws14");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 38)
                {
                    // Step 38 adds id_usuario to wslinear_tokens and creates the permission
                    // catalogue and the user-to-permission table. codigo_permissao is unique in
                    // the catalogue, and the pair codigo_permissao and id_usuario is unique in the
                    // link table, so a user can hold a given permission only once.
                    BaseModel.ExecutaQuery("ALTER TABLE wslinear_tokens ADD COLUMN id_usuario INT(11) NULL;", true, true);

                    BaseModel.ExecutaQuery(@"CREATE TABLE wslinear_permissoes (
                                id INT(11) NOT NULL AUTO_INCREMENT,
                                codigo_permissao INT(11) NOT NULL,
                                descricao VARCHAR(255) NOT NULL, 
                                PRIMARY KEY(id), 
                                UNIQUE KEY(codigo_permissao)
                           );", true, true);

                    BaseModel.ExecutaQuery(@"CREATE TABLE wslinear_usuario_permissoes (
	                            id INT(11) NOT NULL AUTO_INCREMENT,
	                            codigo_permissao INT(11) NOT NULL,
	                            id_usuario INT(11) NOT NULL, 
                                PRIMARY KEY(id), 
                                UNIQUE KEY(codigo_permissao, id_usuario)
                        );", true, true);

                    // Each INSERT ... SELECT grants one permission code to the user whose login
                    // matches the literal in the WHERE: code 1 for the first login and code 3 for
                    // the second. If no such login exists, the SELECT yields no rows and nothing
                    // is inserted, without an error. If the pair already exists, the unique key
                    // refuses it.
                    BaseModel.ExecutaQuery(@"INSERT INTO wslinear_usuario_permissoes (codigo_permissao, id_usuario)
                            SELECT 1 codigo_permissao,id AS id_usuario
                            FROM wslinear_usuarios u
                            WHERE u.login ='linear_monitor';", true, true);

                    BaseModel.ExecutaQuery(@"INSERT INTO wslinear_usuario_permissoes (codigo_permissao, id_usuario)
                            SELECT 3 codigo_permissao,id AS id_usuario
                            FROM wslinear_usuarios u
                            WHERE u.login ='scudra'", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 39)
                {
                    // Step 39 creates wslinear_erros_ged with no primary key or index, so
                    // identical rows are accepted.
                    BaseModel.ExecutaQuery(@"CREATE TABLE wslinear_erros_ged(
	                        id_ws INT(12) NOT NULL DEFAULT 0, 
	                        nometabela CHAR(20) NOT NULL DEFAULT'',
	                        STATUS INT(3) NOT NULL DEFAULT 0,
	                        descricao VARCHAR(75) NOT NULL DEFAULT '',
	                        tipofalha INT(3) NOT NULL DEFAULT 0,	
	                        payload_error LONGTEXT);;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 40)
                {
                    // Step 40 adds processamento_id to wslinear_processamento and three indexes
                    // that end with it. Step 46 later issues the same four calls after step 42 has
                    // dropped these index names.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add processamento_id INT(10) not null default 0", true, true);
                    Util.CriarIndex("wslinear_processamento", "loja, DATA, caixa, processamento_id", "idx_ws13");
                    Util.CriarIndex("wslinear_processamento", "loja, dhProcessamento, caixa, processamento_id", "idx_ws14");
                    Util.CriarIndex("wslinear_processamento", "loja, caixa, status, processamento_id", "idx_ws15");

                    // Adds processamento_id 3 to processamento_dados, next to ids 1 and 2 from
                    // step 34. The table has no key, so nothing stops a second row with the same
                    // id.
                    BaseModel.ExecutaQuery("insert into wslinear_processamento_dados(processamento_id,processamento_descricao) values(3,'Recriar Arquivos ZenbeZo')", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Handles steps 0 to 20 and runs first, so it must also normalise counters that match no
        /// block before the later ranges see them.
        /// </summary>
        private static void ExecutarEstrutura_0a20(string NomeTabela, ref int iVersaoWS)
        {
            // The catch only rethrows, so a failure here prevents all three later range methods
            // from running in this call.
            try
            {
                if (iVersaoWS == 0)
                {
                    // versao_wslinear is the column AddVersaoDB writes, so it has to be added
                    // before the first AddVersaoDB call; its default of 0 puts existing rows at
                    // step 0.
                    BaseModel.ExecutaQuery("alter table versao add versao_wslinear int(10) not null default 0;", true, true);
                    // Creates the cashier-live table with the same column list that steps 22, 29
                    // and 47 use under the lower-case name.
                    BaseModel.ExecutaQuery("CREATE TABLE IF NOT EXISTS wsLinear_CXLive (caixa int(3) not null default 0, loja int(3) not null default 0 ,  datahora TIMESTAMP, IpCaixa varchar(20), primary key(caixa,loja)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    // Sets the counter to 4 so that AddVersaoDB stores 5; a database at 0 skips
                    // steps 1 to 4 and goes straight on to step 5 in this call.
                    iVersaoWS = 4;
                    AddVersaoDB(ref iVersaoWS);
                }

                // Counters from 1 to 4, which no block handles, and any negative value are raised
                // to 5 in memory only; nothing is stored until step 5 finishes. For example, a
                // stored 3 runs step 5 and then stores 6.
                if (iVersaoWS < 5)
                {
                    iVersaoWS = 5;
                }

                if (iVersaoWS == 5)
                {
                    // Step 5 adds vlrNFCe with a zero default to six fixed monthly tables.
                    BaseModel.ExecutaQuery("alter table wslinear0318_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0418_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0518_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0618_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);

                    // This sets 5, and AddVersaoDB then adds one, so the step ends at 6 and stores
                    // 6. Step 6 below then runs in this same run.
                    iVersaoWS = 5;
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 6)
                {
                    // Step 6 adds vlrNFCe to two fixed tables, one of them also named in step 5's
                    // list.
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add vlrNFCe decimal(16, 3) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 7)
                {
                    // Step 7 places cpfcnpj right after loja with an empty default in each listed
                    // table; the AFTER clause only sets the column's position and changes no data.
                    BaseModel.ExecutaQuery("alter table wslinear0318_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0418_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0518_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0618_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add cpfcnpj varchar(20) not null default '' after loja;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 8)
                {
                    // Step 8 adds NFeDevol after wsXmotivo in five fixed tables, so each of those
                    // tables must already have a wsXmotivo column for its ALTER to succeed.
                    BaseModel.ExecutaQuery("alter table wslinear1018_arqs add NFeDevol int(9) not null default 0 after wsXmotivo;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1118_arqs add NFeDevol int(9) not null default 0 after wsXmotivo;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1218_arqs add NFeDevol int(9) not null default 0 after wsXmotivo;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0119_arqs add NFeDevol int(9) not null default 0 after wsXmotivo;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0219_arqs add NFeDevol int(9) not null default 0 after wsXmotivo;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }
                if (iVersaoWS == 9)
                {
                    // Step 9 adds Datahora_rec_ws as text of up to 20 characters after hora, with
                    // an empty default, to nine fixed tables.
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1018_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1118_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1218_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0119_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0219_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add Datahora_rec_ws varchar(20) not null default '' after hora;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 10)
                {
                    // Steps 10, 11 and 12 each add one zero-default integer column to the same
                    // nine tables: idGED, then QtdRej, then check_RX. A table that did not exist
                    // when a step ran stays without that column, because later steps add columns
                    // only to the tables they name.
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1018_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1118_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1218_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0119_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0219_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add idGED int(9) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 11)
                {
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1018_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1118_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1218_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0119_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0219_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add QtdRej int(3) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 12)
                {
                    BaseModel.ExecutaQuery("alter table wslinear0718_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0818_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0918_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1018_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1118_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear1218_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0119_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0219_arqs add check_RX int(1) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add check_RX int(1) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 13)
                {
                    // Step 13 adds idGED and QtdRej to one fixed table with the same definitions
                    // as steps 10 and 11.
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0319_arqs add QtdRej int(3) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }


                if (iVersaoWS == 14)
                {
                    // Step 14 places datamov right after data, as a nullable DATE, in the current
                    // month's table only; step 24 later fills it from data in five fixed tables.
                    BaseModel.ExecutaQuery("alter table " + NomeTabela + " add column `datamov` DATE NULL DEFAULT NULL after `data`", true, true);
                    // Also adds versao_WSLinearService to the versao table, next to the counter
                    // column, with an empty default.
                    BaseModel.ExecutaQuery("alter table versao add versao_WSLinearService varchar(15) not null default '';", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 15)
                {
                    // Step 15 indexes chaveNFe on the current month's table with a plain CREATE
                    // INDEX, so the name idx_ws09 must not already exist on that table for the
                    // statement to succeed.
                    BaseModel.ExecutaQuery("CREATE INDEX idx_ws09 on " + NomeTabela + " (chaveNFe)", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }


                if (iVersaoWS == 16)
                {
                    // Step 16 adds the three columns of steps 10 to 12 to one more fixed table,
                    // then to the current month's table named by NomeTabela.
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add check_RX int(1) not null default 0;", true, true);


                    BaseModel.ExecutaQuery("alter table " + NomeTabela + " add idGED int(9) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table " + NomeTabela + " add QtdRej int(3) not null default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table " + NomeTabela + " add check_RX int(1) not null default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 17)
                {
                    // Step 17 creates Integracao_Logs with an auto-increment id that is both the
                    // primary key and the only column of idx_ws01. It then adds status with
                    // default 0 in a second statement. Step 53 later deletes rows by status and
                    // retorno and widens id.
                    BaseModel.ExecutaQuery("CREATE TABLE Integracao_Logs(" +
                                            "id INT(10) NOT NULL AUTO_INCREMENT, nome_integracao varchar(25) not null default '', data DATE DEFAULT NULL, hora VARCHAR(25) NOT NULL DEFAULT '', filial INT(3) NOT NULL DEFAULT 0, origem VARCHAR(25) NOT NULL DEFAULT '',"+
                                            "id_origem VARCHAR(25) NOT NULL DEFAULT'', url VARCHAR(255) NOT NULL DEFAULT '', retorno longtext, payload longtext ,PRIMARY KEY (id), INDEX idx_ws01 (id)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);
                    BaseModel.ExecutaQuery("alter table integracao_logs add status int(1) not null default 0", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 18)
                {
                    // Step 18 creates wsLinear_fxinut holding NumINI and NumFIM for each Caixa,
                    // Serie and Filial, with zero defaults and an index led by id. Step 25 later
                    // adds columns to it, and step 49 adds indexes under the lower-case name.
                    BaseModel.ExecutaQuery("CREATE TABLE if not exists wsLinear_fxinut (" +
                                           "id INT(10) NOT NULL AUTO_INCREMENT, "+
                                           "DATA DATE, Caixa INT(3) not null DEFAULT 0, Serie INT(3) NOT NULL DEFAULT 0, "+
                                           "Filial INT(3) NOT NULL DEFAULT 0, NumINI INT(9) NOT NULL DEFAULT 0, NumFIM INT(9) NOT NULL DEFAULT 0, "+
                                           "PRIMARY KEY(ID), INDEX IDX_O1(id, serie, Caixa, DATA)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);
                    
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 19)
                {
                    // Step 19 adds the three LONGTEXT XML columns to four fixed tables, one ALTER
                    // per column, in the same form step 25 uses for its tables.
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0419_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear0519_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0519_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0519_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear0619_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0619_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0619_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear0719_arqs add XMLNFCE LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0719_arqs add XMLNFCE_CANC LONGTEXT", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear0719_arqs add XMLNFCE_INUT LONGTEXT", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 20)
                {
                    // Step 20 rewrites wscstat in five fixed tables in two passes: 218 becomes 101
                    // only where status_arq is 2, and 206 becomes 102 only where status_arq is 4.
                    // For example, a row with wscstat 218 and status_arq 4 is left as it is. The
                    // two passes select different rows, so their order does not change the result.
                    BaseModel.ExecutaQuery("update wslinear0719_arqs set wscstat = 101 where wscstat = 218 and status_arq = 2", true, true);
                    BaseModel.ExecutaQuery("update wslinear0819_arqs set wscstat = 101 where wscstat = 218 and status_arq = 2", true, true);
                    BaseModel.ExecutaQuery("update wslinear0919_arqs set wscstat = 101 where wscstat = 218 and status_arq = 2", true, true);
                    BaseModel.ExecutaQuery("update wslinear1019_arqs set wscstat = 101 where wscstat = 218 and status_arq = 2", true, true);
                    BaseModel.ExecutaQuery("update wslinear1119_arqs set wscstat = 101 where wscstat = 218 and status_arq = 2", true, true);

                    BaseModel.ExecutaQuery("update wslinear0719_arqs set wscstat = 102 where wscstat = 206 and status_arq = 4", true, true);
                    BaseModel.ExecutaQuery("update wslinear0819_arqs set wscstat = 102 where wscstat = 206 and status_arq = 4", true, true);
                    BaseModel.ExecutaQuery("update wslinear0919_arqs set wscstat = 102 where wscstat = 206 and status_arq = 4", true, true);
                    BaseModel.ExecutaQuery("update wslinear1019_arqs set wscstat = 102 where wscstat = 206 and status_arq = 4", true, true);
                    BaseModel.ExecutaQuery("update wslinear1119_arqs set wscstat = 102 where wscstat = 206 and status_arq = 4", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Handles steps 41 to 60. Several blocks here issue statements from earlier steps again,
        /// and each repeat still advances the counter by exactly one.
        /// </summary>
        private static void ExecutarEstrutura_41a60(string NomeTabela, ref int iVersaoWS)
        {
            // The catch only rethrows, so a failure skips the 61 to 80 range for this run.
            try
            {
                if (iVersaoWS == 41)
                {
                    // Step 41 adds the driver date and version columns to wslinear_cxlive; the
                    // same two ALTERs run again in steps 47 and 54.
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_driverdll date", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add ver_driverdll varchar(15) not null default ''", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 42)
                {
                    // Drops idx_ws01 to idx_ws18 from wslinear_processamento, formatting each
                    // number with two digits, so i = 7 gives idx_ws07 and i = 18 gives idx_ws18.
                    // The range reaches beyond idx_ws15, the highest name that earlier steps
                    // created on this table.
                    for (int i = 1; i <= 18; i++)
                    {
                        Util.RemoverIndex("wslinear_processamento", "idx_ws" + i.ToString("00"));
                        // Waits 500 milliseconds after each removal, so the loop takes about nine
                        // seconds before any rebuilding starts.
                        System.Threading.Thread.Sleep(500);
                    }

                    // Rebuilds twelve indexes, each ending in processamento_id except idx_ws12,
                    // which holds dhProcessamento alone. idx_ws13 to idx_ws15 are not recreated
                    // here; they return in step 46.
                    Util.CriarIndex("wslinear_processamento", "data, processamento_id", "idx_ws01");
                    Util.CriarIndex("wslinear_processamento", "data, loja, processamento_id", "idx_ws02");
                    Util.CriarIndex("wslinear_processamento", "data, loja, caixa, processamento_id", "idx_ws03");
                    Util.CriarIndex("wslinear_processamento", "data, loja, caixa, tipoproc, processamento_id", "idx_ws04");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, processamento_id", "idx_ws05");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, processamento_id", "idx_ws06");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, caixa, processamento_id", "idx_ws07");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, caixa, tipoproc, processamento_id", "idx_ws08");
                    Util.CriarIndex("wslinear_processamento", "data, loja, tipoproc, processamento_id", "idx_ws09");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento, loja, tipoproc, processamento_id", "idx_ws10");
                    Util.CriarIndex("wslinear_processamento", "STATUS, loja, DATA, caixa, serie, num_nfce, rv, tipoproc, processamento_id", "idx_ws11");
                    Util.CriarIndex("wslinear_processamento", "dhProcessamento", "idx_ws12");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 43)
                {
                    // Step 43 turns situacao into LONGTEXT; MODIFY keeps the existing text.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento MODIFY situacao LONGTEXT", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 44)
                {
                    // Step 44 issues ADD PRIMARY KEY on id, which the database accepts only if the
                    // table has no primary key at that moment.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento ADD PRIMARY KEY(id)", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 45)
                {
                    // Step 45 passes the name apuraitenstmp to Util.RemoverTabelaTemporaria and
                    // changes nothing else.
                    Util.RemoverTabelaTemporaria("apuraitenstmp");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 46)
                {
                    // Step 46 issues the processamento_id column and the idx_ws13 to idx_ws15
                    // indexes exactly as step 40 did, restoring the three names that step 42
                    // dropped.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add processamento_id INT(10) not null default 0", true, true);
                    Util.CriarIndex("wslinear_processamento", "loja, DATA, caixa, processamento_id", "idx_ws13");
                    Util.CriarIndex("wslinear_processamento", "loja, dhProcessamento, caixa, processamento_id", "idx_ws14");
                    Util.CriarIndex("wslinear_processamento", "loja, caixa, status, processamento_id", "idx_ws15");

                    // Indexes NomeArq on the current month's table under idx_ws13, the name step
                    // 37 used there for a different column list.
                    Util.CriarIndex(NomeTabela, "NomeArq", "idx_ws13");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 47)
                {
                    // Step 47 repeats the wslinear_cxlive CREATE IF NOT EXISTS and the two driver
                    // columns from step 41, so a database that skipped those gets them here.
                    BaseModel.ExecutaQuery("CREATE TABLE IF NOT EXISTS wslinear_cxlive (caixa int(3) not null default 0, loja int(3) not null default 0 , datahora TIMESTAMP, IpCaixa varchar(20), primary key(caixa,loja)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_driverdll date", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add ver_driverdll varchar(15) not null default ''", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 48)
                {
                    // Step 48 creates wslinear_restricoes keyed by empresa alone, with a default
                    // of 1, so the table holds at most one restriction row per empresa. Steps 51
                    // and 59 repeat this CREATE IF NOT EXISTS, and step 61 adds two columns.
                    BaseModel.ExecutaQuery("create table if not exists wslinear_restricoes (empresa int(3) not null default 1, cod_block int(10) not null default 0, desc_block varchar(250) not null default '', datahora datetime, primary key(empresa)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 49)
                {
                    // Step 49 adds three indexes to wslinear_fxinut; IDX_O3 extends IDX_O2 by
                    // DATA.
                    Util.CriarIndex("wslinear_fxinut", "Filial", "IDX_O2");
                    Util.CriarIndex("wslinear_fxinut", "Filial,DATA", "IDX_O3");
                    Util.CriarIndex("wslinear_fxinut", "Caixa, Serie, Filial, NumINI, NumFIM", "IDX_O4");

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 50)
                {
                    // Step 50 adds dt_contigenciaAuto as text of up to 25 characters with an empty
                    // default.
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_contigenciaAuto varchar(25) not null default ''", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 51)
                {
                    //confere se deu certo executar as implementações das versoes 48, 49 e 50 
                    BaseModel.ExecutaQuery("create table if not exists wslinear_restricoes (empresa int(3) not null default 1, cod_block int(10) not null default 0, desc_block varchar(250) not null default '', datahora datetime, primary key(empresa)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    // Repeats step 49's three index calls with the same names and columns.
                    Util.CriarIndex("wslinear_fxinut", "Filial", "IDX_O2");
                    Util.CriarIndex("wslinear_fxinut", "Filial,DATA", "IDX_O3");
                    Util.CriarIndex("wslinear_fxinut", "Caixa, Serie, Filial, NumINI, NumFIM", "IDX_O4");

                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_contigenciaAuto varchar(25) not null default ''", true, true);

                    // Advances only after the repeated CREATE, index and column calls have all
                    // returned.
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 52)
                {
                    // Step 52 is step 38 statement for statement: the tokens column, both
                    // permission tables, and the two grants, whose unique key stops a user from
                    // receiving the same code twice.
                    BaseModel.ExecutaQuery("ALTER TABLE wslinear_tokens ADD COLUMN id_usuario INT(11) NULL;", true, true);

                    BaseModel.ExecutaQuery(@"CREATE TABLE wslinear_permissoes (
                                id INT(11) NOT NULL AUTO_INCREMENT,
                                codigo_permissao INT(11) NOT NULL,
                                descricao VARCHAR(255) NOT NULL, 
                                PRIMARY KEY(id), 
                                UNIQUE KEY(codigo_permissao)
                           );", true, true);

                    BaseModel.ExecutaQuery(@"CREATE TABLE wslinear_usuario_permissoes (
	                            id INT(11) NOT NULL AUTO_INCREMENT,
	                            codigo_permissao INT(11) NOT NULL,
	                            id_usuario INT(11) NOT NULL, 
                                PRIMARY KEY(id), 
                                UNIQUE KEY(codigo_permissao, id_usuario)
                        );", true, true);

                    // As in step 38, a login that does not exist produces no row and no error.
                    BaseModel.ExecutaQuery(@"INSERT INTO wslinear_usuario_permissoes (codigo_permissao, id_usuario)
                            SELECT 1 codigo_permissao,id AS id_usuario
                            FROM wslinear_usuarios u
                            WHERE u.login ='linear_monitor';", true, true);

                    BaseModel.ExecutaQuery(@"INSERT INTO wslinear_usuario_permissoes (codigo_permissao, id_usuario)
                            SELECT 3 codigo_permissao,id AS id_usuario
                            FROM wslinear_usuarios u
                            WHERE u.login ='scudra'", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 53)
                {
                    // Step 53 first deletes every row whose status is not 0, then the rows with
                    // status 0 and an empty retorno. A row with status 0 and a null retorno
                    // matches neither statement, because null never compares equal to an empty
                    // string, and it is kept.
                    BaseModel.ExecutaQuery("delete from integracao_logs where status <> 0", true, true);
                    BaseModel.ExecutaQuery("delete from integracao_logs where status = 0 and retorno = ''", true, true);
                    // MODIFY replaces the whole column definition, so NOT NULL and AUTO_INCREMENT
                    // are restated; leaving either out would remove it from id.
                    BaseModel.ExecutaQuery("alter table integracao_logs MODIFY id INT(15) NOT NULL AUTO_INCREMENT", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 54)
                {
                    // Step 54 issues again the driver columns from steps 41 and 47, the
                    // processamento_dados columns from step 34 (this time without AFTER), and
                    // dt_contigenciaAuto from steps 50 and 51.
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_driverdll date", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add ver_driverdll varchar(15) not null default ''", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear_processamento_dados add processamento_id INT(10) not null default 0", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento_dados add processamento_descricao VARCHAR(100) default null", true, true);

                    BaseModel.ExecutaQuery("alter table wslinear_cxlive add dt_contigenciaAuto varchar(25) not null default ''", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 55)
                {
                    // Step 55 adds cod_mod with a default of 65 to the current month's table, so
                    // every existing row in that table reads 65.
                    BaseModel.ExecutaQuery("alter table " + NomeTabela + " add cod_mod INT(3) not null default 65", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 56)
                {
                    // Step 56 registers processamento_id 4 in processamento_dados and adds
                    // valorTotal and codControle to wslinear_processamento; step 58 issues the
                    // same two ALTERs again.
                    BaseModel.ExecutaQuery("insert into wslinear_processamento_dados(processamento_id,processamento_descricao) values (4,'Importação Coletor')", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add valorTotal DECIMAL(16,5) default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add codControle INT(11) default 0;", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 57)
                {
                    // CHANGE COLUMN repeats each column's name, so PASTACONT and PASTAPEND keep
                    // their names and only become nullable LONGTEXT with a null default.
                    BaseModel.ExecutaQuery("ALTER TABLE wslinear_configuracoes CHANGE COLUMN PASTACONT PASTACONT LONGTEXT DEFAULT NULL", true, true);
                    BaseModel.ExecutaQuery("ALTER TABLE wslinear_configuracoes CHANGE COLUMN PASTAPEND PASTAPEND LONGTEXT DEFAULT NULL", true, true);

                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 58)
                {
                    // Step 58 repeats step 56's two column additions on wslinear_processamento.
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add valorTotal DECIMAL(16,5) default 0;", true, true);
                    BaseModel.ExecutaQuery("alter table wslinear_processamento add codControle INT(11) default 0;", true, true);

                    // idx_ws14 has the same name and columns as step 37's index on the current
                    // month's table, and idx_ws15 indexes loja with StatusGED.
                    Util.CriarIndex(NomeTabela, "loja, data, caixa, serie, num_nfce, rv", "idx_ws14");
                    Util.CriarIndex(NomeTabela, "loja, StatusGED", "idx_ws15");
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 59)
                {
                    //confere se deu certo executar as implementações das versoes 48, 49 e 50 
                    BaseModel.ExecutaQuery("create table if not exists wslinear_restricoes (empresa int(3) not null default 1, cod_block int(10) not null default 0, desc_block varchar(250) not null default '', datahora datetime, primary key(empresa)) engine=" + EvneNex.Repositorio.Ini.Engine, true, true);

                    // Step 59 makes one more CREATE IF NOT EXISTS attempt for wslinear_restricoes
                    // before the counter moves on to 60.
                    AddVersaoDB(ref iVersaoWS);
                }

                if (iVersaoWS == 60)
                {
                    // Step 60 indexes logcnf on empresa, caixa and data.
                    Util.CriarIndex("logcnf", "empresa,caixa,data", "index2");

                    AddVersaoDB(ref iVersaoWS);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Raises the counter by one, first in the caller's variable through ref and then in the
        /// database, so both hold the next step to run. For example, a call at 61 leaves 62 in
        /// memory and runs update versao set versao_wslinear = 62. The UPDATE has no WHERE, so
        /// every row of versao receives the value.
        /// </summary>
        private static void AddVersaoDB(ref int iVersao)
        {
            iVersao = iVersao + 1;
            // If this write throws, the variable has already been raised, but the exception ends
            // the run, so only the stored value decides where the next call starts. For a
            // non-negative int, ToString writes plain digits into the SQL text.
            BaseModel.ExecutaQuery("update versao set versao_wslinear = " + iVersao.ToString());
        }

    }
#pragma warning restore CS0619 // Type or member is obsolete
}
