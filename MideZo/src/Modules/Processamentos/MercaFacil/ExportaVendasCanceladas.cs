/*
 * Scheduled job that, for each MercaFacil integration loaded with the true argument, gets a
 * cancelled-sale exporter from ExportacaoFactory and runs it with one logger shared across the
 * run. OnConfigure sets the schedule before Processar is ever called.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.MercaFacil;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.MercaFacil
{
    /// <summary>
    /// Cancelled-sales export. It is off by default and never scheduled until configured.
    /// </summary>
    public sealed class ExportaVendasCanceladas : BaseProcessamento
    {
        /// <summary>
        /// The same Id keys the logger created in Processar.
        /// </summary>
        public override int Id()
        {
            return 92;
        }

        public override string Descricao()
        {
            return "Integração MercaFacil - Exporta Vendas Canceladas";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.MercaFacil;
        }

        public override void OnConfigure()
        {
            // Runs first so the settings below replace whatever the base sets.
            base.OnConfigure();
            base.Habilitado = false;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            // Intervalo and IntervaloErro match, so a run after a failure waits as long as one
            // after a success.
            base.Intervalo = 43200;
            base.IntervaloErro = 43200;
            base.PrevisaoExecucao = DateTime.Now.AddMinutes(10.0);
        }

        public override bool Processar()
        {
            try
            {
                MelroNiaMonitorRealTimeLogger _log = new MelroNiaMonitorRealTimeLogger(this.Id());
                // There is no Habilitado check here. An exception from one integration skips the
                // rest and propagates to the scheduler.
                foreach (var integracao in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.MercaFacil, true))
                {
                    var exportacao = ExportacaoFactory.ConcreteExportacaoVendaCancelada(integracao);
                    exportacao.Exportar(integracao, _log);
                }
                // An empty integration list still returns true.
                return true;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace.
                throw;
            }
        }
    }
}
