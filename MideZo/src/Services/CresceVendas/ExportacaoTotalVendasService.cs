/*
 * Builds the total-sales service from a new integration repository and a new total-sales
 * repository. It then runs that service's automatic export for the given branch synchronously and
 * returns its boolean result.
 */
using System.Text.Json;
using AutoMapper;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Repositories;
using ZenriVan.Repositories.CresceVendas;
using ZenriVan.Services.CresceVendas.V2.Cargas;

namespace MideZo.Services.CresceVendas
{
    public class ExportacaoTotalVendasService
    {
        /// <summary>
        /// Holds no state; every dependency is created inside each Exportar call.
        /// </summary>
        public ExportacaoTotalVendasService() {}

        public bool Exportar(int filial)
        {
            var integracaoRepository = new IntegracaoRepository(MideZo.GerenciadorServicos.ServiceContainer.GetInstance<RenveLio.Logging.IGalnoNor>());
            var totalVendasRepository = new TotalVendasRepository();
            var totalVendasService = new TotalVendasService(integracaoRepository, totalVendasRepository);
            return totalVendasService.ProcessarExportacaoAutomatica(filial).GetAwaiter().GetResult();
        }
    }
}
