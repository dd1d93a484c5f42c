/*
 * For each CresceVendas integration, calls ExportacaoVendasNaoEnviadasService.Exportar with its
 * branch and a real-time logger. Unlike the cancellation, final and total jobs, it is marked
 * continuous (Continuo = true); it is disabled by default and repeats every 5 minutes, with the
 * first run due 5 minutes after configuration.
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
    public sealed class ExportaVendasNaoEnviadas : BaseProcessamento
    {
        /// <summary>
        /// Built once in the constructor and reused across runs and branches.
        /// </summary>
        private readonly ExportacaoVendasNaoEnviadasService _service;

        public ExportaVendasNaoEnviadas()
        {
            _service = new ExportacaoVendasNaoEnviadasService();
        }

        public override int Id()
        {
            return 114;
        }
        
        public override string Descricao()
        {
            return "Cresce Vendas - Exportação de vendas não enviadas";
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
            
            // One minute count drives Intervalo, IntervaloErro and PrevisaoExecucao, so changing
            // it here moves all three together.
            var minutos = 5;
            // 5 minutes gives TotalSeconds 300.0; Truncate drops any fraction, so a fractional
            // minute count such as 2.5 gives exactly 150 before the conversion to int.
            Intervalo = Convert.ToInt32(Math.Truncate(TimeSpan.FromMinutes(minutos).TotalSeconds));
            IntervaloErro = Convert.ToInt32(Math.Truncate(TimeSpan.FromMinutes(minutos).TotalSeconds));
            
            PrevisaoExecucao = DateTime.Now.AddMinutes(minutos);
        }

        public override bool Processar()
        {
            try
            {
                // A new logger is created on each run and keyed by this job's Id, 114; the same
                // instance is shared by every branch in the loop.
                var logger = new MelroNiaMonitorRealTimeLogger(Id());
                
                // An exception from one branch's export ends the loop for the remaining branches
                // in this run.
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
