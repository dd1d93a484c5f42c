/*
 * For each CresceVendas integration, calls ExportacaoVendasPendentesService.Exportar with its
 * branch and a real-time logger keyed by this job's Id. The job is disabled by default and marked
 * continuous; it repeats every 600 seconds (10 minutes), and its first run is due 10 minutes after
 * configuration.
 */
using System;
using System.Runtime.CompilerServices;
using ZenriVan.DatabaseLoggers;
using MideZo.Core;
using MideZo.Core.Model;
using MideZo.Core.Modules;
using MideZo.Services.CresceVendas;
using MideZo.Model;
using LinearMonitorCommons.Model;
using MideZo.Services;
using LinearMonitorCommons.DB;
using LinearMonitorCommons;
using MideZo.Core.Modules.Processamentos;
using EvneNex.DB;
using System.Data.Common;
using Newtonsoft.Json;

namespace MideZo.Modules.Processamentos.CresceVendas
{
    public sealed class ExportaVendasPendentes : BaseProcessamento
    {
        /// <summary>
        /// Single service instance created in the constructor and used for every branch on every
        /// run.
        /// </summary>
        private readonly ExportacaoVendasPendentesService _service;

        public ExportaVendasPendentes()
        {
            _service = new ExportacaoVendasPendentesService();
        }

        public override int Id()
        {
            return 110;
        }
        
        public override string Descricao()
        {
            return "Cresce Vendas - Exportação de vendas pendentes";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.CresceVendas;
        }
        
        public override void OnConfigure()
        {
            base.OnConfigure();
            
            Habilitado = false; 
            Continuo = true;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true; 
            Intervalo = 600;
            // After a failed run the job also waits 600 seconds.
            IntervaloErro = 600;
            PrevisaoExecucao = DateTime.Now.AddSeconds(600);
        }

        public override bool Processar()
        {
            try
            {
                // Created fresh on each run with Id() 110 and shared by all branches in the loop
                // below.
                var logger = new MelroNiaMonitorRealTimeLogger(Id());
                
                // Branches are exported in order; an exception in one of them ends the loop, so
                // the later branches wait for the next run.
                foreach (var integ in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.CresceVendas))
                {
                    _service.Exportar(integ.Filial, logger);
                }

                return true;
                             
            }
            catch
            {
                throw;
            }
        }
    }
}
