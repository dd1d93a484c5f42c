/*
 * Deletes old WSLinear log files through ApagarLogs.ApagarLogsWS when the WSLinear configuration
 * is enabled; otherwise the run fails with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model.Processamentos;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ApagarArquivosLogs : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 73;
        }

        public override string Descricao()
        {
            return "WSLinear - Apagar Logs Antigos";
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
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // 60*60*12 = 43200 seconds, so the job runs every 12 hours; after an error it retries
            // in 5*60 = 300 seconds.
            Intervalo = 60*60*12;
            IntervaloErro = 5 * 60;
            // Set to now so the first run is due at once.
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();

                // The enabled flag is checked on every run, before anything is deleted.
                if (wsLinearConfig.Habilitado)
                {
                    ApagarLogs.ApagarLogsWS();
                }else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

            }
            catch (Exception ex)
            {
                // Rethrows with the original stack trace, so the scheduler receives the failure
                // unchanged.
                throw;
            }

            return true;
        }
    }
}
