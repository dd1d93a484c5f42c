/*
 * This Scanntech job transmits pending sales. Executar records a failure without processing when
 * SCANNTECH_HABILITADO is 0. Otherwise Processar calls ReenviarVendasMigration, resets logs whose
 * sale flag is 2 and clears this job's monitor error. It then runs PreparaTransmissao,
 * MovimentosPorLog and temp-table removal for each pending log. Finally, if
 * scanntech_fechamentos_reenvio holds a flagged request, it sets ScanntechTransmitirFechamentos
 * (Id 22) to run immediately and deletes the request.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Scanntech;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.Scanntech
{
    /// <summary>
    /// Sales transmission. It is off by default and runs in parallel with other jobs.
    /// </summary>
    public sealed class ScanntechTransmitirVendas : BaseProcessamento
    {
        /// <summary>
        /// Processar uses this same value 21 when it clears the job's error flag in
        /// monitor_processamentos.
        /// </summary>
        public override int Id()
        {
            return 21;
        }

        public override string Descricao()
        {
            return "Integração Scanntech - Transmissão de Vendas";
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
            Habilitado = false;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // A 300-second interval means a run every five minutes once the job is enabled. The
            // first run is planned ten minutes after configuration.
            Intervalo = 300;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddMinutes(10);
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // Only a value of exactly 0 stops the run, and it is then recorded as a failure,
                // not a skip.
                int scanntechHabilitado = LinearMonitorCommons.Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO");
                if (scanntechHabilitado == 0)
                {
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
                var scanntechConfig = new ScanntechConfig();
                int qtdTentativas = scanntechConfig.QuantidadeTentativasVendas;
                // The count here is 1, while ScanntechTransmitirFechamentos passes 2 to the same
                // two methods.
                int qtdRegistros = 1;

                var venda = new ScanntechVenda();
                var log = new ScanntechVendaLog();

                venda.ReenviarVendasMigration();

                // Rows marked 2 are reset to 0 and jsonvenda is cleared. The daily-closing flag is
                // reset too, so a resent sale also gets its closing sent again.
                DBHelper.ExecutaInstrucaoSQL("update scanntech_venda_logs set msg_erro_venda = null, venda_transmitida = 0, fechamento_diario_transmitido = 0, jsonvenda = '' where venda_transmitida = 2");
                // Before the loop runs, this job's own monitor row loses any earlier error flag,
                // message and error time.
                DBHelper.ExecutaInstrucaoSQL("update monitor_processamentos set possui_erro = 0, msg = '', data_hora_erro = null where id_processamento = 21");

                // PendentesTransmissao and PreparaTransmissao must get the same count.
                foreach (var logItem in log.PendentesTransmissao(qtdRegistros))
                {
                    log.PreparaTransmissao(qtdRegistros, logItem);
                    // This call leaves out the third argument that ScanntechTransmitirFechamentos
                    // passes as true.
                    venda.MovimentosPorLog(logItem, scanntechConfig);
                    log.ExcluirTabelaTempScanntech(logItem);
                }
                // A pending resend request triggers job 22 (ScanntechTransmitirFechamentos)
                // immediately. The request rows are then deleted, so the trigger fires once per
                // request.
                if (DBHelper.LerNome("scanntech_fechamentos_reenvio", "executar = 1", "executar") == "1") {
                    DBHelper.ExecutaInstrucaoSQL("update monitor_processamentos set execucao_imediata = 1 where id_processamento = 22");
                    // The delete removes only the flagged request rows, so a later request sets
                    // the trigger again.
                    DBHelper.ExecutaInstrucaoSQL("delete from scanntech_fechamentos_reenvio where executar = 1");
                }
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
