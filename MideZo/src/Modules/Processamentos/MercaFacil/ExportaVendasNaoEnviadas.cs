/*
 * Resends unsent sales to MercaFacil. For each integration loaded with the true argument, the
 * factory may return an exporter for unsent sales. That exporter runs with a shared logger keyed
 * by this job's Id.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.MercaFacil;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.MercaFacil
{
    public sealed class ExportaVendasNaoEnviadas : BaseProcessamento
    {
        public override int Id()
        {
            return 113;
        }

        public override string Descricao()
        {
            return "Integração MercaFacil - Exporta Vendas Não Enviadas";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.MercaFacil;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            // The only MercaFacil job here with Continuo set. It starts disabled, and its first
            // run is ten minutes after configuration.
            base.Continuo = true;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            base.Intervalo = 43200;
            base.IntervaloErro = 43200;
            base.PrevisaoExecucao = DateTime.Now.AddMinutes(10.0);
        }

        public override bool Processar()
        {
            try
            {
                MelroNiaMonitorRealTimeLogger _log = new MelroNiaMonitorRealTimeLogger(this.Id());
                foreach (var integracao in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.MercaFacil, true))
                {
                    var exportacao = ExportacaoFactory.ConcreteExportacaoVendaNaoEnviada(integracao);
                    // A null from the factory means there is no exporter for that integration, so
                    // it is skipped and not treated as an error.
                    if (exportacao != null) {
                        exportacao.Exportar(integracao, _log);
                    }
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
