using System.Text.Json;
using AutoMapper;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Models.CresceVendas.Request;
using ZenriVan.Models.CresceVendas.Request.Authentication;
using ZenriVan.Models.CresceVendas.Request.TotalVendas;
using ZenriVan.Models.CresceVendas.Response;
using ZenriVan.Repositories;
using ZenriVan.Repositories.CresceVendas;
using ZenriVan.Services.CresceVendas.V2.Cargas;
using MideZo.Services.Integracoes.Commons;
using RenveLio.Services;

namespace MideZo.Services.CresceVendas
{
    /// <summary>
    /// Exports a branch's sales totals through the V2 TotalVendasService.
    /// </summary>
    public class ExportacaoTotalVendasService
    {
        public ExportacaoTotalVendasService() {}

        /// <summary>
        /// Blocks on the automatic totals export and returns that service's flag. Exceptions
        /// propagate to the caller.
        /// </summary>
        public bool Exportar(int filial)
        {
            var integracaoRepository = new IntegracaoRepository(MideZo.Services.GerenciadorServicos.ServiceContainer.GetInstance<RenveLio.Logging.IGalnoNor>());
            var totalVendasRepository = new TotalVendasRepository();
            var totalVendasService = new TotalVendasService(integracaoRepository, totalVendasRepository);
            return totalVendasService.ProcessarExportacaoAutomatica(filial).GetAwaiter().GetResult();
        }
    }
}
