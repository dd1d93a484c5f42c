/*
 * For each CresceVendas integration, calls ExportacaoTotalVendasService.Exportar with its branch.
 * The job is disabled by default and not continuous; it repeats every 86400 seconds (24 hours), so
 * it runs once a day, and its first run is due a full day after configuration.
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
    public sealed class ExportaVendasTotal : BaseProcessamento
    {
        /// <summary>
        /// Built once in the constructor and reused for every branch and run.
        /// </summary>
        private readonly ExportacaoTotalVendasService _service;

        public ExportaVendasTotal()
        {
            _service = new ExportacaoTotalVendasService();
        }
        
        public override int Id()
        {
            return 107;
        }
        
        public override string Descricao()
        {
            return "Cresce Vendas - Exportação de total de vendas do dia anterior";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.CresceVendas;
        }
        
        public override void OnConfigure()
        {
            base.OnConfigure();
            
            Habilitado = false; 
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true; 
            Intervalo = 86400;
            // A failed run also waits a full day before it is retried.
            IntervaloErro = 86400;
            PrevisaoExecucao = DateTime.Now.AddSeconds(86400);
        }

        public override bool Processar()
        {
            try
            {
                // An exception from one branch stops the loop, so the remaining branches are not
                // exported until the next daily run.
                foreach (var integ in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.CresceVendas))
                {
                    _service.Exportar(integ.Filial);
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
