/*
 * Batch job for completed sales: loads MercaFacil integrations with the true argument, asks
 * ExportacaoFactory.ConcreteExportacaoVendaLote for an exporter for each, and runs it with one
 * logger created per run. Processar returns true once every integration has exported.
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
    /// Batch variant of the completed-sales export. Continuo is false.
    /// </summary>
    public sealed class ExportaVendasRealizadasLotes : BaseProcessamento
    {
        /// <summary>
        /// Id 100 is also the value the run logger is created with.
        /// </summary>
        public override int Id()
        {
            return 100;
        }

        public override string Descricao()
        {
            return "Integração MercaFacil - Exporta Vendas Realizadas Lote";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.MercaFacil;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            // 43200 with Periodicidade Segundos gives twelve hours between runs, the same after an
            // error.
            base.Intervalo = 43200;
            base.IntervaloErro = 43200;
            base.PrevisaoExecucao = DateTime.Now.AddMinutes(10.0);
        }

        public override bool Processar()
        {
            try
            {
                // Created once, before the loop, and shared by every integration's export.
                MelroNiaMonitorRealTimeLogger _log = new MelroNiaMonitorRealTimeLogger(this.Id());
                foreach (var integracao in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.MercaFacil, true))
                {
                    // An exception from one integration stops the remaining ones and propagates.
                    var exportacao = ExportacaoFactory.ConcreteExportacaoVendaLote(integracao);
                    exportacao.Exportar(integracao, _log);
                }
                return true;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace; nothing is logged here.
                throw;
            }
        }
    }
}
