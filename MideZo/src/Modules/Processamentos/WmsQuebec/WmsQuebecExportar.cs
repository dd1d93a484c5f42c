/*
 * Runs the WMS Quebec export of registration data through the Linearlib.clsLinear COM object. It
 * inherits the lock and WMS_INTEGRACAO_EXTERNA check from BaseQuebec. Processar resets the
 * integration status, records a start entry, runs the export and then records completion. An
 * exception from the COM call skips the completion entry and is rethrown, so the status is left at
 * start.
 */
using MideZo.Core.Model;
using MideZo.Model.WmsQuebec;
using System;

namespace MideZo.Modules.Processamentos.WmsQuebec
{
    public sealed class WmsQuebecExportar : BaseQuebec
    {
        public override int Id()
        {
            return 30;
        }

        public override string Descricao()
        {
            return "Integração WMS Quebec - Exportação de Dados Cadastrais";
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 900;
            IntervaloErro = 0;
            // Interval is 900 seconds (15 minutes), but the first run waits one day after
            // configuration.
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                // Reset comes before the start entry so each run's status begins fresh.
                StatusIntegracao.ReiniciarStatus();
                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.inicio);

                dynamic linear = Microsoft.VisualBasic.Interaction.CreateObject("Linearlib.clsLinear");
                linear.ExportarWmsQuebec();

                // Reached only if ExportarWmsQuebec returned without throwing.
                StatusIntegracao.RegistrarAtividade(StatusIntegracao.TipoAtividade.concluido);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
