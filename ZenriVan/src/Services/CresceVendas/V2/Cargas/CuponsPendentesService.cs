/*
 * Drains the CresceVendas pending-receipt queue for one branch. It looks up the pendentes queue,
 * loads the next pending receipts from it and hands them to the export service's pending-batch
 * method.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using RenveLio.Logging;
using System;
using System.Threading.Tasks;

namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class CuponsPendentesService
    {
        private readonly ICupomRepository _cupomRepository;
        private readonly IFilaRepository<BaseCupom> _filaCupomRepository;
        private readonly IExportacaoCupomService _cuponsDiarioService;
        private readonly IGalnoNor _logger;

        public CuponsPendentesService(
           ICupomRepository cupomRepository,
           IFilaRepository<BaseCupom> filaCupomRepository,
           IExportacaoCupomService cuponsDiarioService,
           IGalnoNor logger
        )
        {
            this._cupomRepository = cupomRepository;
            this._filaCupomRepository = filaCupomRepository;
            this._cuponsDiarioService = cuponsDiarioService;
            this._logger = logger;
        }

        public async Task<bool> ProcessarCuponsPendentes(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var filaPendentes = this._filaCupomRepository.RecuperaFila(Enums.TipoFila.pendentes, Enums.TipoIntegracao.CRESCEVENDAS, "cupons");

            if (String.IsNullOrEmpty(filaPendentes))
            {
                // With no queue name it waits 60 seconds, then still loads and processes using the
                // empty name.
                await Task.Delay(60000);
            }

            var lote = _cupomRepository.CarregarProximosPendentes(Enums.TipoIntegracao.CRESCEVENDAS, filial, filaPendentes, realTimeLogger, null);
            // The list of failed results is discarded; true is returned whenever no exception
            // escapes.
            await this._cuponsDiarioService.ProcessarExportacaoManualPendetesLote(lote);
            return true;
        }
    }
}
