/*
 * Runs weekly. It calls MonitorNFCe.TrProcessarRegistrosRetroativos for older records left
 * unprocessed when WSLinear is enabled; otherwise the run fails with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ProcessarRegistrosRetroativos : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 85;
        }

        public override string Descricao()
        {
            return "WSLinear - Processamento de Registros Retroativos Não Processados";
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
            Periodicidade = Periodicidade.Semanal;
            Configuravel = false;
            Intervalo = 0;
            // After an error the wait is 60*60*24 = 86400 seconds, one day, while normal runs
            // follow the weekly periodicity with Intervalo 0.
            IntervaloErro = 60 * 60 * 24;
            // Due immediately on first scheduling.
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();

                if (wsLinearConfig.Habilitado)
                {
                    MonitorNFCe.TrProcessarRegistrosRetroativos();
                }else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

                // True only after the call returns; every exception, including the disabled case,
                // is rethrown as it is.
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
