/*
 * Weekly WSLinear maintenance job, number 74, that calls ApagarLogs.ApagarRegistrosLogsWS to purge
 * integration log records. Each run writes a start log, builds a new ConfiguracaoWSLinear and
 * purges only when it is enabled. Otherwise it throws, so the run counts as failed.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model.Processamentos;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ApagarRegistrosLogs : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 74;
        }

        public override string Descricao()
        {
            return "WSLinear - Apagar Registros Tabela Integracao_Logs";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.WsLinear;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            // Weekly, with Intervalo and IntervaloErro at zero, unlike the daily log-file cleanup
            // in 73.
            Periodicidade = Periodicidade.Semanal;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 0;
            // Scheduled for now, so the first check after start runs it. Later runs follow the
            // weekly periodicity.
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);
                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();
            
                // When WSLinear is disabled this throws, so the table is not purged and the run is
                // reported as failed.
                if (wsLinearConfig.Habilitado)
                {
                    ApagarLogs.ApagarRegistrosLogsWS();
                }else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

            }
            catch (Exception ex)
            {
                // Rethrows unchanged, keeping the original stack trace for the scheduler.
                throw;
            }

            // Reached only after the purge returns without throwing.
            return true;
        }
    }
}
