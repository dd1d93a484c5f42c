/*
 * Scheduled job that exports completed sales: each MercaFacil integration loaded with the true
 * argument gets an exporter from ExportacaoFactory.ConcreteExportacaoVenda, and all of them write
 * to one logger created per run. Apart from its Id and texts, it differs from the batch variant
 * only in Continuo and the factory method.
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
    /// Completed-sales export. Continuo is true, like the unsent-sales job.
    /// </summary>
    public sealed class ExportaVendasRealizadas : BaseProcessamento
    {
        public override int Id()
        {
            return 91;
        }

        public override string Descricao()
        {
            return "Integração MercaFacil - Exporta Vendas Realizadas";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.MercaFacil;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            // Continuo is the only scheduling setting here that differs from the other MercaFacil
            // exports in this module.
            base.Continuo = true;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            base.Intervalo = 43200;
            base.IntervaloErro = 43200;
            // Taken from the clock when OnConfigure runs, so the first run is ten minutes after
            // configuration.
            base.PrevisaoExecucao = DateTime.Now.AddMinutes(10.0);
        }

        public override bool Processar()
        {
            try
            {
                MelroNiaMonitorRealTimeLogger _log = new MelroNiaMonitorRealTimeLogger(this.Id());
                // There is no null check on the factory result here, unlike the unsent-sales job.
                // One failing integration stops the rest.
                foreach (var integracao in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.MercaFacil, true))
                {
                    var exportacao = ExportacaoFactory.ConcreteExportacaoVenda(integracao);
                    // The same logger instance is passed to every integration's export.
                    exportacao.Exportar(integracao, _log);
                }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
