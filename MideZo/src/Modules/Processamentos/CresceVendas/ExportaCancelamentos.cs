/*
 * For each integration loaded by Integracao.CarregaIntegracoes for CresceVendas, passes its branch
 * to ExportacaoCancelamentosService.Exportar. The job is disabled by default and not continuous;
 * it repeats every 900 seconds (15 minutes), and its first run is due 15 minutes after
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
    public sealed class ExportaCancelamentos : BaseProcessamento
    {
        /// <summary>
        /// Created once in the constructor and reused for every branch on every run.
        /// </summary>
        private readonly ExportacaoCancelamentosService _service;

        public ExportaCancelamentos()
        {
            _service = new ExportacaoCancelamentosService();
        }

        public override int Id()
        {
            return 109;
        }
        
        public override string Descricao()
        {
            return "Cresce Vendas - Exportação de cancelamentos";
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
            Intervalo = 900;
            // A failed run also waits the same 900 seconds.
            IntervaloErro = 900;
            PrevisaoExecucao = DateTime.Now.AddSeconds(900);
        }

        public override bool Processar()
        {
            try
            {
                // Branches run one after another; an exception from one of them ends the loop, so
                // the remaining branches wait for the next run.
                foreach (var integ in Integracao.CarregaIntegracoes(Integracao.IdIntegracao.CresceVendas))
                {
                    _service.Exportar(integ.Filial);
                }

                // Returned even when no integrations are loaded.
                return true;
                             
            }
            catch
            {
                throw;
            }
        }
    }
}
