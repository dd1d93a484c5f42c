/*
 * Builds NFC-e analysis panel figures for every active store and keeps one summary row per store
 * and month in wslinear_divergencia_dados. Processar first purges rows older than three months,
 * then runs ProcessarDadosAnalise for the current and the previous month. That method reads the
 * active registers and stores, asks PainelAnaliseNFCe for each store's counts and hands them to
 * SalvarDadosAnalise. SalvarDadosAnalise replaces that store's row for the month inside one
 * transaction. Failures are collected per store and per month instead of stopping the run, and are
 * raised together at the end.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DorveTo.Model;
using DorveTo.Model.AnaliseNFCe;
using EvneNex;
using EvneNex.Model;
using EvneNex.DB;
using EvneNex.Services;

namespace MideZo.Modules.Processamentos.WSLinear
{
    /**
     * 
     * Processamento: 103
     * 
     * 
     * 
     */

    public sealed class GerarDadosAnalise : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 103;
        }

        public override string Descricao()
        {
            return "WSLinear - Gerar dados NFCe análise";
        }

        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            return LinearMonitorCommons.Model.GrupoProcessamento.WsLinear;
        }

        public override void OnConfigure()
        {
           
            base.OnConfigure();

            Habilitado = true;


            Continuo = false;


            Periodicidade = Core.Model.Periodicidade.Segundos;

            Configuravel = false;

            // 21600 seconds between runs; after an error the retry comes in 300 seconds.
            Intervalo = 60 * 60 * 6; // 6h
            IntervaloErro = 5 * 60;

            /// Se está entre as 04 da manhã e até às 16hrs
            if (DateTime.Now.Hour >= 4 && DateTime.Now.Hour <= 15)
            {
                // From 04:00 to 15:59 the first run is today at 16:00; for example, starting at
                // 10:30 plans 16:00 today.
                PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Today, 16, 0, 0);
            }
            else if (DateTime.Now.Hour < 4)
            {
                // Before 04:00, for example at 02:00, the first run is 04:00 the same day.
                PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Today, 4, 0, 0);
            }
            else
            {
                // From 16:00 on, for example at 20:00, the first run moves to 04:00 the next day.
                PrevisaoExecucao = LinearMonitorCommons.Helper.SetTime(DateTime.Today.AddDays(1), 4, 0, 0);
            }

            
        }

        public override bool Liberado()
        {
            return true;
        }

        public override bool Processar()
        {
            // Holds messages from both months, so a failure in one month does not keep the other
            // from running.
            List<string> erros = new List<string>();

            // The purge runs before the loop and outside its try, so an error here ends the whole
            // run before any month is processed.
            RemoverAntigosTabelaDadosAnalise();

            // Value 1 is the current month and 2 the previous month; ProcessarDadosAnalise chooses
            // its reference date from this number.
            for (int competencia = 1; competencia <= 2; competencia++)
            {
                try
                {
                    erros.AddRange(ProcessarDadosAnalise(competencia));
                }
                catch (Exception ex)
                {
                    // Rebuilt only for the message, so it names the month the failed call was
                    // working on.
                    var dataCompetencia = competencia == 1
                        ? DateTime.Now
                        : DateTime.Now.AddMonths(-1);

                    erros.Add($"Competência {dataCompetencia:MM/yyyy}: {ex.Message}");
                    EvneNex.Util.CriarLog($"Processamento 103 - Erro geral na competência {dataCompetencia:MM/yyyy}: {ex.Message}\nStack: {ex.StackTrace}", "GerarDadosAnalise", "Processar", false, false, false, false, TipoLog.LinearProcessamento);
                }
            }

            // Any collected error fails the run, with all messages joined by " | ", even though
            // the stores that succeeded are already saved.
            if (erros.Any())
                throw new System.Exception("Processamento 103 concluído parcialmente. " + string.Join(" | ", erros));

            return true;
        }

        private void RemoverAntigosTabelaDadosAnalise() {
            // The cutoff is today minus three months, written as yyyy-MM-dd; only rows strictly
            // before it are deleted, so a run on the 15th keeps rows from the 15th three months
            // back onward.
            string delete = "delete from wslinear_divergencia_dados where data < '" + DateTime.Now.AddMonths(-3).ToString("yyyy-MM-dd") + "'";
            BaseModel.ExecutaQuery(delete);            
        }
        private List<string> ProcessarDadosAnalise(int tipo)
        {
            List<string> erros = new List<string>();
            /*INICIO PAINEL ANÁLISE NFCe*/
            DateTime dataAtual = DateTime.Now;
            // Type 1 keeps the current moment as the reference date; type 2 moves it to the last
            // day of the previous month, so a run on any day of March gives the last day of
            // February, 28 or 29.
            if (tipo == 2)
            {

                var  dataCompetencia = new DateTime(DateTime.Now.AddMonths(-1).Year, DateTime.Now.AddMonths(-1).Month, 1);
                dataAtual = new DateTime(dataCompetencia.Year, dataCompetencia.Month, Util.UltimoDiaMes(dataCompetencia).Day);
            }

            EvneNex.Util.CriarLog($"Processamento 103 - Iniciando competência {dataAtual:MM/yyyy}.", "GerarDadosAnalise", "ProcessarDadosAnalise", false, false, false, false, TipoLog.LinearProcessamento);


            // Caixas da Tabela Cadecf, trazendo os PDVs que não estão cessados.
            var caixaCessado = DBHelper.LerNome("cadecf", "ecf_cessado = 0", "group_concat(CONVERT(caixa, CHAR(8)))", sTipo: "C");

            // Recuperar as empresas/Lojas ativas na tabela de empresas
            var empresas = DBHelper.LerNome(
                "empresa",
                "emp_ativa = 1",
                "group_concat(CONVERT(emp_codigo, CHAR(8)) order by emp_codigo asc)",
                sTipo: "C"
            );

            // No active store is an error for the whole month; Processar catches it and records
            // it.
            if (string.IsNullOrWhiteSpace(empresas))
                throw new System.Exception("Não foram encontradas empresas ativas para gerar os dados de análise.");

            // The store list arrives as one comma-joined string; a non-numeric piece makes
            // int.Parse throw here, outside the per-store try, which ends the month.
            foreach (int emp_codigo in empresas.Split(',').Select(int.Parse).ToList())
            {
                DateTime inicioFilial = DateTime.Now;

                // Each store has its own try, so a failing store is logged and listed while the
                // other stores still run.
                try
                {
                    // Código que vai gravar os dados na Tabela WSLinear_Divergencia_Dados Ele verifica se já não existe um mesmo registro e depois grava.

                    // Modelo que contém os dados
                    var dados = new PainelAnaliseNFCe(dataAtual, emp_codigo)
                        .RetornaDadosNFCE(caixaCessado, false);

                    // Saved with the same reference date, so the row belongs to the month being
                    // processed.
                    SalvarDadosAnalise(dataAtual, emp_codigo, dados);

                    EvneNex.Util.CriarLog(
                        $"Processamento 103 - Filial {emp_codigo}, competência {dataAtual:MM/yyyy}, concluída em {(DateTime.Now - inicioFilial).TotalSeconds:N1}s. "
                        + $"Produtos={dados.CadastroProdutos}, Rejeitadas={dados.Rejeitados}, Contingências={dados.Contingencias}, "
                        + $"Pendentes={dados.Pendentes}, Divergências={dados.DivergenciasVendas}, Saltos={dados.SaltosNumeracao}, GED={dados.PendentesGED}.",
                        "GerarDadosAnalise", "ProcessarDadosAnalise", false, false, false, false, TipoLog.LinearProcessamento);
                }
                catch (System.Exception ex)
                {
                    var mensagem = $"Filial {emp_codigo}, competência {dataAtual:MM/yyyy}: {ex.Message}";
                    erros.Add(mensagem);
                    EvneNex.Util.CriarLog($"Processamento 103 - {mensagem}\nStack: {ex.StackTrace}", "GerarDadosAnalise", "ProcessarDadosAnalise", false, false, false, false, TipoLog.LinearProcessamento);
                }
            }

            // Empty when every store was saved; Processar merges this list into its own.
            return erros;
        }

        /// <summary>
        /// Replaces a store's figures for one month. It deletes every row of that year, month and
        /// store, then inserts the new counts. Both commands share one transaction, so a failed
        /// insert leaves the old rows in place.
        /// </summary>
        private void SalvarDadosAnalise(DateTime data, int empresa, DadosNFCE dados)
        {
            // BeginTransaction is called straight away, so ConexaoBD must hand back an open
            // connection; the connection and the transaction are disposed when the block ends.
            using (IDbConnection conexao = DBHelper.ConexaoBD())
            using (IDbTransaction transacao = conexao.BeginTransaction())
            {
                try
                {
                    //Excluindo register existente.
                    using (IDbCommand comandoDelete = conexao.CreateCommand())
                    {
                        comandoDelete.Transaction = transacao;
                        // Rows are matched by the year and month of their data column, so any day
                        // of the month counts; a rerun within the month overwrites the row instead
                        // of adding one.
                        comandoDelete.CommandText = "delete from wslinear_divergencia_dados where year(data) = @ano and month(data) = @mes and loja = @loja";
                        // Adicionando parâmetros
                        AdicionarParametro(comandoDelete, "@ano", data.Year);
                        AdicionarParametro(comandoDelete, "@mes", data.Month);
                        AdicionarParametro(comandoDelete, "@loja", empresa);
                        // Executando o comando
                        comandoDelete.ExecuteNonQuery();
                    }

                    using (IDbCommand comando = conexao.CreateCommand())
                    {
                        comando.Transaction = transacao;
                        // Definindo o SQL com parâmetros
                        comando.CommandText = @"insert into wslinear_divergencia_dados 
                                                (data, hora, loja, cadastro_produtos, rejeitadas, contingencias, 
                                                 pendentes, divergencias_analise, pend_ged, saltos_nfce,
                                                 processamento68, processamento70) 
                                              VALUES 
                                                (@data, @hora, @loja, @cadastro_produtos, @rejeitadas, @contingencias, 
                                                 @pendentes, @divergencias_analise, @pend_ged, @saltos_nfce,
                                                 @processamento68, @processamento70)";

                        // Adicionando parâmetros
                        AdicionarParametro(comando, "@data", data.Date);
                        // data stores only the date and hora stores the time of this save, so each
                        // row shows when it was last refreshed.
                        AdicionarParametro(comando, "@hora", DateTime.Now.TimeOfDay);
                        AdicionarParametro(comando, "@loja", empresa);
                        AdicionarParametro(comando, "@cadastro_produtos", dados.CadastroProdutos);
                        AdicionarParametro(comando, "@rejeitadas", dados.Rejeitados);
                        AdicionarParametro(comando, "@contingencias", dados.Contingencias);
                        AdicionarParametro(comando, "@pendentes", dados.Pendentes);
                        AdicionarParametro(comando, "@divergencias_analise", dados.DivergenciasVendas);
                        AdicionarParametro(comando, "@pend_ged", dados.PendentesGED);
                        AdicionarParametro(comando, "@saltos_nfce", dados.SaltosNumeracao);
                        AdicionarParametro(comando, "@processamento68", dados.Processamento68);
                        AdicionarParametro(comando, "@processamento70", dados.Processamento70);

                        // Executando o comando
                        comando.ExecuteNonQuery();
                    }

                    // The commit comes only after both commands succeed; any exception rolls both
                    // back and is rethrown to the per-store catch.
                    transacao.Commit();
                }
                catch
                {
                    transacao.Rollback();
                    throw;
                }
            }
        }

        /// <summary>
        /// Uses the command's own CreateParameter, so the parameter belongs to whatever provider
        /// the connection uses; the value is passed as object and its database type is left to that
        /// provider.
        /// </summary>
        private static void AdicionarParametro(IDbCommand comando, string nome, object valor)
        {
            IDbDataParameter parametro = comando.CreateParameter();
            parametro.ParameterName = nome;
            parametro.Value = valor;
            comando.Parameters.Add(parametro);
        }
    }
}
