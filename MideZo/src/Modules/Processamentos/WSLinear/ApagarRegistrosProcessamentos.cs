/*
 * Runs weekly. It first asks ConfiguracaoService to open the configured firewall port. Then, if
 * WSLinear is enabled, it deletes old processing records through
 * ApagarRegistros.ApagarRegistrosProcessamentos; if not, it fails with MonitorException.
 */
using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using DorveTo.Model.Processamentos;
using EvneNex.Model;
using EvneNex.Services;

namespace MideZo.Modules.Processamentos.WSLinear
{
    public sealed class ApagarRegistrosProcessamentos : Core.Modules.Processamentos.BaseProcessamento
    {
        public override int Id()
        {
            return 79;
        }

        public override string Descricao()
        {
            return "WSLinear - Apagar Registros Processamentos";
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
            IntervaloErro = 0;
            // Set to now, so the first weekly run is due immediately.
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                EvneNex.Util.CriarLog($"Iniciando processamento Linear Monitor (${Id()})", "", "", false, false, false, false, TipoLog.LinearProcessamento);
                // Runs before the enabled check, so the firewall call happens even on runs that
                // then fail because WSLinear is disabled.
                new ConfiguracaoService().LiberarPortaConfiguradaFirewall();
                ConfiguracaoWSLinear wsLinearConfig = new ConfiguracaoWSLinear();

                if (wsLinearConfig.Habilitado)
                {
                    ApagarRegistros.ApagarRegistrosProcessamentos();
                }
                else
                {
                    // A disabled WSLinear makes the run fail with an exception instead of
                    // returning false.
                    throw new LinearMonitorCommons.MonitorException("WSLinear não habilitado.");
                }

            }
            catch (Exception ex)
            {
                throw;
            }

            // Reached only when no exception was thrown above.
            return true;
        }
    }
}
