/*
 * Every five hours, writes WSLinear configuration information to the log by calling
 * clsGeral.GerarInfoLogWS, provided WSLinear is enabled.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model;
using EvneNex.Extensions;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class EscreveLogConfiguracao : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 67;
        }

        public override string Descricao()
        {
            return "WSLinear - Exibe os logs de configuração";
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
            // 5*60*60 = 18000 seconds; after an error the wait is the same 18000 seconds.
            Intervalo = 5*60*60; //5hrs
            IntervaloErro = 5*60*60;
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
                    // Unlike the sibling jobs, the run's result comes straight from
                    // GerarInfoLogWS, so a false from it becomes this run's result.
                    return clsGeral.GerarInfoLogWS();
                }else
                {
                    // A disabled WSLinear is treated as an error, not as a skipped run.
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

            }
            catch (Exception ex)
            {
                throw;
            }

        }
    }
}
