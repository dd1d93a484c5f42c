/*
 * This Scanntech job transmits daily closings for pending sale logs. Executar first reads
 * SCANNTECH_HABILITADO and, when it is 0, records a failure without processing. Otherwise
 * Processar purges old Scanntech rows, resets logs whose daily-closing flag is 2 and clears this
 * job's monitor error. Then, for each pending log, it runs PreparaTransmissao, MovimentosPorLog
 * and PendentesPorLog and drops the temp table. The two private promotion methods send promotion
 * closings and write an OK or error status back to scanntech_venda_logs for the matching date and
 * store.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Linq;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Modules.Processamentos.Scanntech
{
    /// <summary>
    /// Daily-closing transmission. It runs in parallel with other jobs and first runs ten minutes
    /// after configuration.
    /// </summary>
    public sealed class ScanntechTransmitirFechamentos : BaseProcessamento
    {
        /// <summary>
        /// ScanntechTransmitirVendas refers to this same value 22 when it requests an immediate run
        /// of this job.
        /// </summary>
        public override int Id()
        {
            return 22;
        }

        public override string Descricao()
        {
            return "Integração Scanntech - Transmissão Fechamentos";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Scanntech;
        }

        public override bool ExecutaEmParalelo()
        {
            return true;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            // The job is scheduled monthly with interval 0. It can also be started early through
            // the immediate-execution flag that ScanntechTransmitirVendas sets.
            Periodicidade = Periodicidade.Mensal;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddMinutes(10);
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // The parameter is read as an int, and only exactly 0 blocks the run, so any other
                // value lets it proceed.
                int scanntechHabilitado = LinearMonitorCommons.Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");
                if (scanntechHabilitado == 0)
                {
                    // This is caught below and passed to RegistraFalha, so a disabled integration
                    // shows up as a failed run, not a skipped one.
                    throw new MonitorException(string.Format("Parâmetro SCANNTECH_HABILITADO = {0}", scanntechHabilitado), MonitorExceptionEnum.Types.Erro, Util.NumeroErroParametroDesconfigurado);
                }

                if (Processar())
                {
                    processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                // With a null processamento, the failure is dropped without being recorded.
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            try
            {
                // One config instance is built per run and shared by the purge and by every log
                // item.
                var scanntechConfig = new ScanntechConfig();
                var venda = new ScanntechVenda();
                var log = new ScanntechVendaLog();
                var fechamento = new ScanntechVendaFechamentoDiario();

                int qtdTentativas = scanntechConfig.QuantidadeTentativasVendas;

                // Purging runs before the status reset and the pending query, so logs past the
                // cutoff are deleted before they can be picked up.
                this.Manutencao_Logs_Scanntech(scanntechConfig);
                // Rows marked 2 go back to 0 with their error cleared, so this run retries them.
                DBHelper.ExecutaInstrucaoSQL("update scanntech_venda_logs set fechamento_diario_transmitido = 0, msg_erro_diario = null where fechamento_diario_transmitido = 2");
                // Id 22 is this job's own Id, so its error flag is cleared before every run.
                DBHelper.ExecutaInstrucaoSQL("update monitor_processamentos set possui_erro = 0, msg = '', data_hora_erro = null where id_processamento = 22");
                // This delete runs on every pass without a condition. When no row links processing
                // 121 to group 4, it affects nothing.
                DBHelper.ExecutaInstrucaoSQL("delete from relacao_grupo_processamento_monitor_processamento where id_processamento = 121 and id_grupo_processamento = 4");

                // For each pending log the order is: prepare, movements, daily closing, then drop
                // the temp table. If a step throws, the loop stops and that item's temp table is
                // not dropped.
                foreach (var logItem in log.PendentesTransmissao(2))
                {
                    // The count 2 here is the same value given to PendentesTransmissao above.
                    log.PreparaTransmissao(2, logItem);
                    // The third argument true is what ScanntechTransmitirVendas leaves out when it
                    // calls MovimentosPorLog.
                    venda.MovimentosPorLog(logItem, scanntechConfig, true);
                    fechamento.PendentesPorLog(scanntechConfig, logItem);
                    log.ExcluirTabelaTempScanntech(logItem);
                }

                return true;
            }
            catch (AggregateException ex)
            {
                string msgErro = "";

                foreach (var item in ex.InnerExceptions)
                {
                    // Each inner exception adds one block with its message, inner exception and
                    // stack trace to the combined text.
                    msgErro += string.Format("Mensagem: {0} | Inner: {1} | Stack: {2} \n\n", item.Message, item.InnerException, item.StackTrace);
                }

                // Only the aggregate's first inner exception becomes InnerException, and the rest
                // appear only in the message.
                throw new Exception(msgErro, ex.InnerException);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// First it ensures scanntech_movimentos exists, then it deletes rows older than
        /// LimiteDiasEnvio plus one days from the four Scanntech tables. Any failure goes back up
        /// to Processar.
        /// </summary>
        private void Manutencao_Logs_Scanntech(ScanntechConfig scanntechConfig)
        {
            try
            {
                // The table is created when missing so the delete below does not fail on a fresh
                // database.
                if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente("scanntech_movimentos"))
                {
                    // The key spans data, hora, cupom, caixa and filial. The storage engine comes
                    // from Ini.Engine, and "if not exists" keeps the statement harmless if the
                    // table appears between the check and the create.
                    DBHelper.ExecutaInstrucaoSQL("create table if not exists scanntech_movimentos(data date, hora time, cupom varchar(10), caixa varchar(3), filial int, acrescimo decimal(10, 3), desconto decimal(10, 3), total decimal(10, 3), movimento_json text, data_hora_registro datetime, primary key(data, hora, cupom, caixa, filial)) engine=" + Ini.Engine);
                }
                // With LimiteDiasEnvio = 7, this deletes rows dated on or before today minus 8
                // days. The same cutoff applies to the three tables below.
                DBHelper.ExecutaInstrucaoSQL("delete from scanntech_movimentos " + String.Format("where data <= date((now() - interval {0} day))", (scanntechConfig.LimiteDiasEnvio + 1)));
                DBHelper.ExecutaInstrucaoSQL("delete from scanntech_venda_logs " + String.Format("where data <= date((now() - interval {0} day))", (scanntechConfig.LimiteDiasEnvio + 1)));
                DBHelper.ExecutaInstrucaoSQL("delete from scanntech_fechamentos " + String.Format("where data_fechamento <= date((now() - interval {0} day))", (scanntechConfig.LimiteDiasEnvio + 1)));
                // datahora is reduced to its date so the cutoff compares whole days.
                DBHelper.ExecutaInstrucaoSQL("delete from scanntech_envios_log " + String.Format("where date(datahora) <= date((now() - interval {0} day))", (scanntechConfig.LimiteDiasEnvio + 1)));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// On success, only rows still at 0 for this date and store are marked OK. On an exception,
        /// every row for that date and store gets the error status and message.
        /// </summary>
        private void TransmitirFechamentoPromocao(ScanntechConfig config, ScanntechVendaLog log)
        {
            string sql = "";

            try
            {
                // The per-product method catches its own transmission errors. So the catch below
                // is reached when PendentesPorLog throws or when a per-product update statement
                // throws.
                var fechamentosPromocao = ScanntechVendaFechamentoPromocao.PendentesPorLog(log);
                foreach(var fechamento in fechamentosPromocao)
                {
                    this.TransmitirFechamentoPromocaoPorProduto(config, log, fechamento);
                }

                sql = "update scanntech_venda_logs set ";
                sql += string.Format(" fechamento_promocao_transmitido = {0}, msg_erro_promocao = null", (int)ScanntechTransmissao.TransmitidoOk);
                // The filter on status 0 keeps rows that the per-product method already marked as
                // errors from being overwritten as OK.
                sql += string.Format(" where fechamento_promocao_transmitido = 0 and data ='{0}' ", Helper.FormataData(log.Data, Helper.FormatoData.Usa));
                // The store code is zero-padded to three digits, e.g. 7 becomes "007".
                sql += string.Format(" and loja = '{0}' ", log.EmpresaCodigo.ToString("000"));
            }
            catch (Exception ex)
            {
                sql = "update scanntech_venda_logs set ";
                // The message goes through TrataCaracteresEspeciaisBD before it is placed inside
                // the quoted SQL literal.
                sql += string.Format(" fechamento_promocao_transmitido = {0},msg_erro_promocao = '{1}'", (int)ScanntechTransmissao.TransmitidoException, LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(ex.Message));
                sql += string.Format(" where data ='{0}' ", Helper.FormataData(log.Data, Helper.FormatoData.Usa));
                sql += string.Format(" and loja = '{0}' ", log.EmpresaCodigo.ToString("000"));
            }

            // Both branches build a complete statement, so exactly one update runs whether or not
            // transmission failed.
            DBHelper.ExecutaInstrucaoSQL(sql);
        }

        /// <summary>
        /// This method sends one promotion closing and records the outcome on the log rows for that
        /// date, store, caixa and cancellation flag.
        /// </summary>
        private void TransmitirFechamentoPromocaoPorProduto(ScanntechConfig config, ScanntechVendaLog log, ScanntechVendaFechamentoPromocao fechamento)
        {
            string sql = "update scanntech_venda_logs set";
            string where = "";

            try
            {
                where = string.Format(" where data ='{0}' ", Helper.FormataData(log.Data, Helper.FormatoData.Usa));
                where += string.Format(" and loja = '{0}' ", log.EmpresaCodigo.ToString("000"));
                where += " and caixa = '{0}' and cancelamento = '{1}' ";

                // The where clause is built before Transmitir, so a transmission failure still has
                // a full filter available in the catch.
                fechamento.Transmitir(config);

                sql += string.Format(" fechamento_promocao_transmitido = {0},msg_erro_promocao = null", (int)ScanntechTransmissao.TransmitidoOk);
                sql += String.Format(where, fechamento.Caixa, fechamento.Cancelamento ? 1 : 0);
            }
            catch (Exception ex)
            {
                // The error path writes the TransmitidoException status and the escaped message to
                // the same rows the success path would mark OK.
                sql += string.Format(" fechamento_promocao_transmitido = {0},", (int)ScanntechTransmissao.TransmitidoException);
                sql += string.Format(" msg_erro_promocao = '{0}'", LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(ex.Message));
                sql += String.Format(where, fechamento.Caixa, fechamento.Cancelamento ? 1 : 0);
            }

            DBHelper.ExecutaInstrucaoSQL(sql);
        }
    }
}
