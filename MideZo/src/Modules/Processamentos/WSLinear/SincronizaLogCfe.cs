/*
 * Every 12 hours, runs the WSLinear record maintenance
 * MonitorNFCe.TrProcessarDivergencias_WS_LogCFe with processing type 1 when WSLinear is enabled.
 * Otherwise the run fails with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using DorveTo.Model;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class SincronizaLogCfe : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 70;
        }

        public override string Descricao()
        {
            return "WSLinear - Processamento de Manutenção de Registros";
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
            // 43200 seconds for the normal interval.
            Intervalo = 60*60*12; // a cada 12hrs
            // A failed run also waits 43200 seconds before retrying.
            IntervaloErro = 60*60*12; // 12 hrs
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                // iTipoProc selects type 1; the dadosTX key is present but holds null, so the
                // callee gets the key with no value.
                Dictionary<string, object> dadosTX = new Dictionary<string, object>
                {
                    { "iTipoProc", 1 },
                    {"dadosTX", null}
                };
                
                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();

                if (wsLinearConfig.Habilitado)
                {
                    MonitorNFCe.TrProcessarDivergencias_WS_LogCFe(dadosTX);
                }else
                {
                    // A disabled WSLinear raises MonitorException, which the catch below passes on
                    // unchanged.
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
