/*
 * Processes pending status rows from antecipehoje_status_antecipacao, oldest data_sincronizacao
 * first, and applies each one to the matching title in fn2 for its branch. SOLICITADO blocks the
 * title and REJEITADO releases it; both then mark the row processed. ANTECIPADO splits the title:
 * it copies the fn2 row and its child rows under a new number for the supplier bound to the row's
 * bank, marks the status row with that number, and then closes the original title. LIQUIDADO only
 * marks the row processed. Executar checks an enabling parameter before Processar runs, and
 * records any failure on the Processamento it receives.
 */
using System;
using System.Data;
using System.Linq;
using ZenriVan.DatabaseLoggers;
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules;
using MideZo.Model;
using MideZo.Services;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.AntecipeHoje
{
    /// <summary>
    /// Scheduled job built on BaseProcessamento; the overrides below give its number, description,
    /// group and schedule, and Executar and Processar do the work.
    /// </summary>
    public sealed class AntecipeHojeProcessarAntecipacao :
        MideZo.Core.Modules.Processamentos.BaseProcessamento
    {
        /// <summary>
        /// Fixed job number; each job in this document returns a different value (107, 108, 109,
        /// 110, 114, 124).
        /// </summary>
        public override int Id()
        {
            return 124;
        }
        public override string Descricao()
        {
            return "Antecipe Hoje - Automático";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Concilia;
        }
        /// <summary>
        /// base.OnConfigure runs first, so the assignments after it win over anything the base sets
        /// for the same properties.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            // With Periodicidade.Segundos this is 3600 seconds, one hour between runs;
            // PrevisaoExecucao set to now makes the first run due at once.
            Intervalo = 3600;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }
        public override void Executar(Processamento processamento)
        {
            try
            {
                // Any parameter value other than 1 throws a MonitorException of type Alerta; the
                // catch below hands it to RegistraFalha, so Processar never runs and nothing is
                // written.
                if (Helper.RecuperarParametro<int>("INTEGRACAO_ANTECIPEHOJE_HABILITADO") != 1)
                    throw new MonitorException("Antecipe Hoje - Automático", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);

                // Processar here either returns true or throws, so Atualiza is reached whenever
                // every row was handled without an exception.
                if (Processar())
                    processamento.Atualiza();
            }
            catch (Exception ex)
            {
                // All exceptions are caught here, including those from Processar; when
                // processamento is null the exception is not recorded anywhere.
                if (processamento != null)
                    processamento.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            // This connection is used only by the reader; the writes made for each row go through
            // BaseModel.ExecutaQuery, which is not passed this connection.
            using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                try
                {
                    // Only rows with processado=0 are read, ascending by data_sincronizacao, so
                    // for the same title a SOLICITADO row is applied before a later ANTECIPADO
                    // row.
                    using (var reader = EvneNex.DB.DBHelper.RecuperaReader(
                                "select id, numero_titulo, numero_documento, filial, status, " +
                                "motivo_rejeicao, id_antecipacao, codigo_banco, processado, " +
                                "numero_novo_titulo, data_sincronizacao, data_processamento " +
                                " from antecipehoje_status_antecipacao where processado=0 " +
                                " order by  data_sincronizacao asc", connection, -1, CommandBehavior.Default)
                            as IDataReader)
                    {
                        // Each row is acted on while the reader is still open; an exception on one
                        // row ends the loop, and the rows after it wait for the next run.
                        while (reader.Read())
                        {
                            // The status is upper-cased before matching, so "antecipado" and
                            // "ANTECIPADO" take the same branch; rows with any other status are
                            // skipped and stay at processado=0.
                            string lc_controle = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "status").ToUpper();
                            int li_filial = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "filial");
                            int li_CodigoBanco = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "codigo_banco");
                            int li_titulo = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "numero_titulo");
                            // Primary key of the status row; it is the value passed on so that
                            // TituloProcessado can mark this row.
                            int li_Id_Integracao = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "id");

                            // Se Status = ""SOLICITADO""
                            if (lc_controle == "SOLICITADO")
                            {
                                // Bloquear título
                                BloquearDesbloquear(li_titulo, li_filial, li_Id_Integracao, 0);

                                // Marca a integração como processada
                                TituloProcessado(li_Id_Integracao, RetornaDataHora(), "");
                            }
                            // Se Status = ""REJEITADO""
                            else if (lc_controle == "REJEITADO")
                            {
                                // Bloq=1 sets fn2_controle=1 and fn2_bloqueado_antecipacao=0, the
                                // reverse of what SOLICITADO wrote.
                                BloquearDesbloquear(li_titulo, li_filial, li_Id_Integracao, 1);

                                // The row is marked processed with no new title number, because
                                // the empty string keeps numero_novo_titulo out of the update.
                                TituloProcessado(li_Id_Integracao, RetornaDataHora(), "");
                            }
                            // Se Status = ""ANTECIPADO""
                            else if (lc_controle == "ANTECIPADO")
                            {
                                // No TituloProcessado call here: DesdobrarTitulo marks the row
                                // itself, and only when a supplier was found, so in its skip paths
                                // the row is read again on the next run.
                                DesdobrarTitulo(li_titulo, li_filial, li_CodigoBanco, li_Id_Integracao);
                            }
                            // Se Status = ""LIQUIDADO""
                            else if (lc_controle == "LIQUIDADO")
                            {
                                // fn2 is not touched for LIQUIDADO; the status row is only closed.
                                TituloProcessado(li_Id_Integracao, RetornaDataHora(), "");
                            }
                        }
                        
                    }

                    // Reached even when no rows were pending, so an empty queue still counts as a
                    // successful run.
                    return true;
                }
                catch
                {
                    // Rethrows with the original stack; the using blocks still close the reader
                    // and the connection first.
                    throw;
                }
            }
        }

        /// <summary>
        /// Current local time as year-month-day and 24-hour hour:minute:second; callers put this
        /// text inside quotes in SQL.
        /// </summary>
        private static string RetornaDataHora()
        {
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
        }
        
        /// <summary>
        /// Bloq=0 blocks and any other value releases: fn2_controle receives Bloq itself, and
        /// fn2_bloqueado_antecipacao receives 1 for 0 and 0 otherwise. The update matches every fn2
        /// row with that number and branch, whatever its fn2_parc.
        /// </summary>
        private static void BloquearDesbloquear(int Numero_Titulo, int Filial, int Id, int Bloq)
        {
            // Bloquear ou desbloquear título
            string lc_SQL = "update fn2 set fn2_controle=" + Bloq.ToString();

            // Example: Bloq=0 gives "fn2_controle=0, fn2_bloqueado_antecipacao=1"; Bloq=2 gives
            // controle 2 and the flag 0.
            if (Bloq == 0)
                lc_SQL += ", fn2_bloqueado_antecipacao=1 ";
            else
                lc_SQL += ", fn2_bloqueado_antecipacao=0 ";

            lc_SQL = lc_SQL + " where fn2_num=" + Numero_Titulo.ToString() +
                     " and fn2_empresa=" + Filial.ToString();

            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQL);
        }

        /// <summary>
        /// Closes one status row by its Id, setting processado=1 so the reader query no longer
        /// returns it, and stamps data_processamento with the given text.
        /// </summary>
        private static void TituloProcessado(int Id, string dataFormatada, string Novo_Titulo)
        {
            // Título (Antigo Controle_SIS 2) já processado
            var lc_SQL = "update antecipehoje_status_antecipacao set processado=1, data_processamento='" + dataFormatada + "' where Id=" + Id.ToString();

            // "" and "0" both mean there is no new title. Any other text, such as "1523", is
            // written unquoted into numero_novo_titulo, so it must be numeric. & evaluates both
            // sides, and for bool operands it gives the same result as &&.
            if (Novo_Titulo != "" & Novo_Titulo != "0")
            {
                lc_SQL = "update antecipehoje_status_antecipacao set processado=1, data_processamento='" + dataFormatada +
                         "', numero_novo_titulo=" + Novo_Titulo + " where Id=" + Id.ToString();
            }

            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQL);
        }

        /// <summary>
        /// Deletes every row written for a copied title number in the branch.
        /// </summary>
        private static void RemoverTituloCopiado(string Numero_Titulo, int Filial)
        {
            // The filter uses both number and branch because DesdobrarTitulo copies fn2_empresa
            // from the original, which was selected by that same branch.
            string lc_filtro = " where fn2_num=" + Numero_Titulo + " and fn2_empresa=" + Filial.ToString();
            // Child tables come before fn2, and this is the same set of tables DesdobrarTitulo
            // fills for the new number.
            foreach (var lc_tabela in new[] { "fn2_aux", "fn2_rateio_centrocusto", "fn2_rateio_empresa", "fn2_rateio", "fn2_taxaextra", "fn2" })
                LinearMonitorCommons.Model.BaseModel.ExecutaQuery("delete from " + lc_tabela + lc_filtro);
        }

        /// <summary>
        /// Creates the new title and its child rows and closes the original title. When any of the
        /// three keys is 0, nothing is written, not even an audit entry, and the status row stays
        /// pending.
        /// </summary>
        private static void DesdobrarTitulo(int Titulo, int Filial, int Codigo_Banco, int Id)
        {
            // Desdobrar (Criar título novo) com valor do título passado e inativar o titulo pai
            try
            {
                // & evaluates all three comparisons; the block runs only when title, branch and
                // bank are all nonzero.
                if (Titulo != 0 & Filial != 0 & Codigo_Banco != 0)
                {
                    // Pega o próximo código do título
                    var li_num = Util.ProximoCodigo("fn2", "fn2_num");
                    // Código do Fornecedor a ser usado no novo título (Deve ser um fornecedor que está amarrado ao Banco Antecipação)
                    var li_novoFornecedor = EvneNex.DB.DBHelper.LerNome("cg2", "cg2_banco_numero=" + Codigo_Banco.ToString() + " and cg2_banco_antecipacao=1", "cg2_cod", "N", "", "", null);

                    // An empty or "0" supplier code means no cg2 row is bound to this bank with
                    // cg2_banco_antecipacao=1; the else branch then audits, and the row stays
                    // pending, so the same audit entry is written on every hourly run until a
                    // supplier is set up.
                    if (!string.IsNullOrEmpty(li_novoFornecedor) & li_novoFornecedor != "0")
                    {
                        // Faz uma cópia do título e gera um novo com o valor do título cujo título foi passado no parâmetro da função Desdobrar_Titulo
                        // Também modifica informações do novo título. Alterando as seguintes informações: Número título e Código Fornecedor

                        // Pega o título principal do adiantamento
                        string lc_SQL = "insert into fn2( " +
                                        "fn2_num, fn2_parc, cg2_cod, fn2_tipo, fnb_cod, fn2_doc, fn2_emis, fn2_venc, fn2_vencreal, " +
                                        "fn2_valor, fn2_dtbaixa, fn2_impcheq, cg6_cod, cg6_agen, cg6_nconta, cg6_ncheq, fn2_hist, " +
                                        "fn2_motivo, esj_num, fn2_saldo, fn2_vdesc, fn2_vmulta, fn2_vjuros, fn2_vcorrec, fn2_vliquido, " +
                                        "fn2_nborde, fn2_conta, fn2_gera, cmd_num, cmd_serie, cmd_modelo, fn2_ciac, fn2_online, fn2_clfluxo, " +
                                        "cm7_num, fn2_empresa, fn2_portador, fn2_dtcheque, cc_cod, fn2_marcado, echq_num, fn2_boleto, tes_num, " +
                                        "fn2_dtdigitacao, fn2_conciliado, cm11_num, fn2_pendente, cmd_area, cmd_dtent, fn2_importado, fn2_dtimportacao, " +
                                        "fn2_exportado, fn2_num2, fn2_manual, copag, fn2_autpag, fn2_valchequeTerc, tes_carteira, fn2_controle, fn2_user, " +
                                        "fn2_databloq, fn6_cod, fn2_aglutinado, fn2_controleimp, controle, controle_fn2, controle_empresa, fn2_multabaixa, " +
                                        "fn2_descbaixa, fn2_jurosbaixa, fn2_provisao, cmd_glfiscal, fn2_exportado2, fn2_usuarioinclusao, fn2_usuariobaixa, " +
                                        "fn2_barras, fn7_cod, ctb_integracontab, fn2_descfunrural, cg2_cod_cmd, cmd_emissao, controle_fn2_emp, fn2_hist2, " +
                                        "fn8_cod, fn2_origem, fn2_id_origem, fn2_rateio, " +
                                        "fn2_bloqueado_antecipacao ) ";
                        // The new number from Util.ProximoCodigo replaces fn2_num, and the
                        // supplier found above replaces cg2_cod in the next line.
                        lc_SQL = lc_SQL + "SELECT " + li_num.ToString() + ", ";
                        lc_SQL = lc_SQL + "fn2_parc, " + li_novoFornecedor + ", ";
                        // fn2_doc gets a "D " prefix only when it has at most 8 characters
                        // ('12345' becomes 'D 12345', a 9-character document is kept as is).
                        // Further on, fn2_controle is fixed at 1 and fn2_barras is emptied, and
                        // fn2_bloqueado_antecipacao is copied, so the copy inherits the block that
                        // SOLICITADO set.
                        lc_SQL += "fn2_tipo, fnb_cod, If(LENGTH(fn2.fn2_doc) <= 8, CONCAT('D ', fn2.fn2_doc), fn2.fn2_doc) , fn2_emis, fn2_venc, fn2_vencreal, " +
                                  "fn2_valor, fn2_dtbaixa, fn2_impcheq, cg6_cod, cg6_agen, " +
                                  "cg6_nconta, cg6_ncheq, fn2_hist, fn2_motivo, esj_num, " +
                                  "fn2_saldo, fn2_vdesc, fn2_vmulta, fn2_vjuros, fn2_vcorrec, " +
                                  "fn2_vliquido, fn2_nborde, fn2_conta, fn2_gera, cmd_num, " +
                                  "cmd_serie, cmd_modelo, fn2_ciac, fn2_online, fn2_clfluxo, " +
                                  "cm7_num, fn2_empresa, fn2_portador, fn2_dtcheque, cc_cod, " +
                                  "fn2_marcado, echq_num, fn2_boleto, tes_num, fn2_dtdigitacao, " +
                                  "fn2_conciliado, cm11_num, fn2_pendente, cmd_area, cmd_dtent, " +
                                  "fn2_importado, fn2_dtimportacao, fn2_exportado, fn2_num2, " +
                                  "fn2_manual, copag, fn2_autpag, fn2_valchequeTerc, tes_carteira, " +
                                  " 1 , fn2_user, fn2_databloq, " +
                                  "fn6_cod, fn2_aglutinado, fn2_controleimp, controle, " +
                                  "controle_fn2, controle_empresa, fn2_multabaixa, " +
                                  "fn2_descbaixa, fn2_jurosbaixa, fn2_provisao, cmd_glfiscal, " +
                                  "fn2_exportado2, fn2_usuarioinclusao, fn2_usuariobaixa, " +
                                  "'', fn7_cod, ctb_integracontab, fn2_descfunrural, " +
                                  "cg2_cod_cmd, cmd_emissao, controle_fn2_emp, fn2_hist2, " +
                                  "fn8_cod, fn2_origem, fn2_id_origem, fn2_rateio, fn2_bloqueado_antecipacao ";
                        // Every fn2 row with this number and branch is copied, so a title with
                        // several parcels produces several rows under the new number, each keeping
                        // its fn2_parc.
                        lc_SQL = lc_SQL + " from fn2 WHERE fn2_num = " + Titulo.ToString() + " AND fn2_empresa = " + Filial.ToString();

                        // This insert runs outside the inner try, so if it fails there is nothing
                        // to remove and the exception goes straight to the outer catch.
                        LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQL);

                        // Until the status row is marked processed, a failure removes the copied
                        // rows so the next run can copy the title again from scratch.
                        bool lb_processado = false;
                        // Inside this try, a failure before lb_processado is set removes every row
                        // written under li_num.
                        try
                        {

                        // Reads the new number back from fn2; "0" means the insert copied nothing,
                        // for example because the original title is not in fn2 for this branch.
                        if (EvneNex.DB.DBHelper.LerNome("fn2", "fn2_num=" + li_num.ToString(), "fn2_num", "N", "", "", null) != "0")
                        {
                            // Holds each child-table insert in turn and then the final update of
                            // the original title.
                            string lc_SQLTaxa = "";
                            string lc_dataFormatada = "";

                            // Busca as taxas que estão sendo abatidas do valor do titulo passado e envia para o novo título do fornecedor de antecipação)
                            lc_SQLTaxa = "insert into fn2_taxaextra";
                            // Every fn2_taxaextra row of the original, filtered by number and
                            // branch, is copied with only fn2_num changed to the new number.
                            lc_SQLTaxa = lc_SQLTaxa + "(            fn2_num       , fn2_empresa, cod_taxa, vlr_taxa, per_taxa, fn6_cod, aplicado_na_baixa, registrado_por_migracao) ";
                            lc_SQLTaxa = lc_SQLTaxa + " select " + li_num.ToString() + ", fn2_empresa, cod_taxa, vlr_taxa, per_taxa, fn6_cod, aplicado_na_baixa, registrado_por_migracao  ";
                            lc_SQLTaxa = lc_SQLTaxa + " from fn2_taxaextra  where fn2_num=" + Titulo.ToString() + " and fn2_empresa=" + Filial.ToString();

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);

                            // Tratamento para incluir o rateio no novo titulo criado para o fornecedor de antecipação
                            lc_SQLTaxa = "insert into fn2_rateio (fn2_num, fn2_empresa, fnb_cod, fn2_valor, fn2_valor_bruto, fn2_valor_perc, emp_rateio, id_vinculacao) ";
                            // Same pattern for fn2_rateio: all columns are copied and only fn2_num
                            // is replaced.
                            lc_SQLTaxa = lc_SQLTaxa + " select " + li_num.ToString() + ", fn2_empresa, fnb_cod, fn2_valor, fn2_valor_bruto, fn2_valor_perc, emp_rateio, id_vinculacao ";
                            lc_SQLTaxa = lc_SQLTaxa + " from fn2_rateio  where fn2_num=" + Titulo.ToString() + " and fn2_empresa=" + Filial.ToString();

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);

                            // Tratamento para incluir o rateio de empresa no novo titulo criado para o fornecedor de antecipação
                            lc_SQLTaxa = "insert into fn2_rateio_empresa (fn2_num, fn2_empresa, emp_rateio, valor, fn2_valor_perc, id_vinculacao) ";
                            // Same pattern for fn2_rateio_empresa.
                            lc_SQLTaxa = lc_SQLTaxa + " select " + li_num.ToString() + ", fn2_empresa, emp_rateio, valor, fn2_valor_perc, id_vinculacao ";
                            lc_SQLTaxa = lc_SQLTaxa + " from fn2_rateio_empresa  where fn2_num=" + Titulo.ToString() + " and fn2_empresa=" + Filial.ToString();

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);

                            // Tratamento para incluir o rateio de centro de custo no novo titulo criado para o fornecedor de antecipação
                            lc_SQLTaxa = "insert into fn2_rateio_centrocusto (fn2_num, fn2_empresa, cc_cod, valor, fn2_valor_perc, emp_rateio, id_vinculacao) ";
                            // Same pattern for fn2_rateio_centrocusto; these four inserts fill the
                            // tables that RemoverTituloCopiado clears.
                            lc_SQLTaxa = lc_SQLTaxa + " select " + li_num.ToString() + ", fn2_empresa, cc_cod, valor, fn2_valor_perc, emp_rateio, id_vinculacao ";
                            lc_SQLTaxa = lc_SQLTaxa + " from fn2_rateio_centrocusto  where fn2_num=" + Titulo.ToString() + " and fn2_empresa=" + Filial.ToString();

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);


                            // One timestamp is reused for fn2_aux, data_processamento and
                            // FN2_DTCHEQUE, so all three carry the same value.
                            lc_dataFormatada = RetornaDataHora();
                            Console.WriteLine("Data e hora atual: '" + lc_dataFormatada + "'");

                            lc_SQLTaxa = "insert into fn2_aux (fn2_num, fn2_empresa, datahora_inclusao, usuario_inclusao) ";
                            // Exactly one fn2_aux row is written, with this branch and the shared
                            // timestamp.
                            lc_SQLTaxa = lc_SQLTaxa + " values(" + li_num.ToString() + ", " + Filial.ToString() + ", '" + lc_dataFormatada + "', 9999 )";

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);

                            // (Antigo Controle_SIS 2) já processado gerando o número do novo Título.
                            TituloProcessado(Id, lc_dataFormatada, li_num.ToString());
                            // From this point a failure no longer removes the copy, because the
                            // status row is already closed and will not be retried; an error in
                            // the update below leaves the new title in place and the original not
                            // yet closed.
                            lb_processado = true;

                            // Atualiza o título principal dizendo que foi um titulo desdobrado.
                            lc_SQLTaxa = "update fn2 set fn2_dtbaixa=fn2_emis, CG6_COD=99 ";
                            lc_SQLTaxa = lc_SQLTaxa + ", cg6_ncheq=0, FN2_MOTIVO='TÍTULO DESDOBRADO', Fn2_online=1 ";
                            lc_SQLTaxa = lc_SQLTaxa + ", FN2_DTCHEQUE = '" + lc_dataFormatada;
                            lc_SQLTaxa = lc_SQLTaxa + "', controle_fn2=1, fn2_usuariobaixa=9999 ";
                            lc_SQLTaxa = lc_SQLTaxa + ", fn2_bloqueado_antecipacao=1 ";
                            lc_SQLTaxa = lc_SQLTaxa + " where fn2_num=" + Titulo.ToString() + " and fn2_empresa=" + Filial.ToString();

                            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(lc_SQLTaxa);
                        }
                        else
                        {
                            // (Antigo Controle_SIS 2) já processado.
                            TituloProcessado(Id, RetornaDataHora(), "");

                            // Registra na auditoria que o novo título não foi encontrado
                            string auditoriaMsg = "Título: " + Titulo.ToString().Trim() + " - Empresa: " + Filial.ToString().Trim() + " não foi encontrado na tabela FN2";
                            // In this branch the status row is closed without a new number, and
                            // the audit names the original title and branch.
                            var audit = new Auditoria("Antecipe Hoje - Automático", "Desdobramento", auditoriaMsg);
                            audit.Gravar();
                        }
                        }
                        catch
                        {
                            if (!lb_processado)
                                RemoverTituloCopiado(li_num.ToString(), Filial);
                            // The exception continues through the outer catch to Processar, which
                            // stops the loop for the rest of this run.
                            throw;
                        }
                    }
                    else
                    {
                        // The audit records title, branch and bank; no TituloProcessado call is
                        // made, so the row is picked up again next run.
                        string auditoriaMsg = "Título: " + Titulo.ToString().Trim() + " - Empresa: " + Filial.ToString().Trim() + " - Banco " + Codigo_Banco.ToString().Trim() +
                                              " - Retornou novoForn = 0 ";
                        var audit = new Auditoria("Antecipe Hoje - Automático", "Desdobramento", auditoriaMsg);
                        audit.Gravar();
                    }
                }
            }
            catch (Exception)
            {
                // Rethrows unchanged to Processar.
                throw;
            }
        }
    }
}
