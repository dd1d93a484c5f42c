/*
 * Runs every hour. When WSLinear is enabled, it processes GED file protocols through
 * MonitorNFCe.Processar_Protocolos_GED; otherwise it fails with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model;
using EvneNex.Model;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ProcessarProtocolosGED : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 87;
        }

        public override string Descricao()
        {
            return "WSLinear - Processar Protocolos Arquivos (GED)";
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
            // Unlike most sibling WSLinear jobs, this one is marked Configuravel.
            Configuravel = true;
            Intervalo = 60*60; // 1hr
            // After an error the wait is also 3600 seconds.
            IntervaloErro = 60*60;
            PrevisaoExecucao = DateTime.Now;
        }

        /// <summary>
        /// Always returns true, so this job does not depend on the base class's answer.
        /// </summary>
        public override bool Liberado()
        {
            return true;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);

                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();
 
                if (wsLinearConfig.Habilitado)
                {
                    MonitorNFCe.Processar_Protocolos_GED();
                }else
                {
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

                // Reached only if the protocol call returned without throwing; the catch just
                // rethrows.
                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
