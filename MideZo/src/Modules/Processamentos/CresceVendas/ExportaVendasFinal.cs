/*
 * For each CresceVendas integration loaded by Integracao.CarregaIntegracoes, calls
 * ExportaVendaFinalService.Exportar with its branch. The job is disabled by default and not
 * continuous; it repeats every 60 seconds, and the first run is due one interval after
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
    public sealed class ExportaVendasFinal : BaseProcessamento
    {
        /// <summary>
        /// One service instance, built in the constructor, serves every branch on every run.
        /// </summary>
        private readonly ExportaVendaFinalService _service;

        public ExportaVendasFinal()
        {
            _service = new ExportaVendaFinalService();
        }
        
        public override int Id()
        {
            return 108;
        }
        
        public override string Descricao()
        {
            return "Cresce Vendas - Exportação de vendas finalizadas";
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
            Intervalo = 60;
            IntervaloErro = 60;
            PrevisaoExecucao = DateTime.Now.AddSeconds(Intervalo);
        }

        public override bool Processar()
        {
            try
            {
                // Sequential per branch; an exception from one branch ends the loop, and the
                // remaining branches wait for the next run.
                foreach (var integ in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.CresceVendas))
                {
                    _service.Exportar(integ.Filial);
                }

                // Also returned when no integrations are loaded.
                return true;
                             
            }
            catch
            {
                throw;
            }
        }
    }
}
