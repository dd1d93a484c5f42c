/*
 * Exports operators to MercaFacil. For each MercaFacil integration that is enabled,
 * ExportacaoFactory picks the operator exporter and runs it. All exports in a run share one
 * real-time logger keyed by this job's Id.
 */
using ZenriVan.DatabaseLoggers;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.MercaFacil;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Modules.Processamentos.MercaFacil
{
    
    public sealed class ExportaOperadores : BaseProcessamento
    {
        public override int Id()
        {
            return 90;
        }

        public override string Descricao()
        {
            return "Integração MercaFacil - Exporta Operador";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.MercaFacil;
        }

        /// <summary>
        /// The job starts disabled, and its first run is ten minutes after configuration. Intervalo
        /// and IntervaloErro get the same value.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = false;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Segundos;
            base.Configuravel = true;
            base.Intervalo = 43200;
            base.IntervaloErro = 43200;
            base.PrevisaoExecucao = DateTime.Now.AddMinutes(10.0);
        }

        /// <summary>
        /// Returns true once every enabled integration has exported. The first exception ends the
        /// run and reaches the caller.
        /// </summary>
        public override bool Processar()
        {
            try
            {
                MelroNiaMonitorRealTimeLogger _log = new MelroNiaMonitorRealTimeLogger(this.Id()); 
                foreach (var integracao in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.MercaFacil))
                {
                    // Disabled integrations are skipped here, so only those with Habilitado set
                    // reach the factory.
                    if (integracao.Habilitado){
                        var exportacao = ExportacaoFactory.ConcreteExportacaoOperador(integracao);
                        exportacao.Exportar(integracao,_log);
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
