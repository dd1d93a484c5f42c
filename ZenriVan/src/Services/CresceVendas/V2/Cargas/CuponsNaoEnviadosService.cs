/*
 * Sends again the coupons not yet exported to CresceVendas for one branch. It reads the last
 * export date stored under the daily-coupon control key and loads the batch of unsent coupons
 * using that date. It then hands the whole batch to the coupon export service. The result is
 * always true; problems surface only as exceptions from the repositories or the export service.
 */
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using RenveLio.Logging;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;
using EvneNex;
using EvneNex.Extensions;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;


namespace ZenriVan.Services.CresceVendas.V2.Cargas
{
    public class CuponsNaoEnviadosService
    {
        private readonly ICupomRepository _cupomRepository;
        private readonly IExportacaoCupomService _cuponsDiarioService;
        private readonly IGalnoNor _logger;
        private readonly IControleRepository _controleRepository;

        public CuponsNaoEnviadosService(ICupomRepository cupomRepository, IExportacaoCupomService cuponsDiarioService, IGalnoNor logger, IControleRepository controleRepository)
        {
            _cupomRepository = cupomRepository;
            _cuponsDiarioService = cuponsDiarioService;
            _logger = logger;
            _controleRepository = controleRepository;
        }


        public async Task<bool> ProcessarCuponsNaoEnviados(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var dataUltimaExportacao = _controleRepository.BuscarDataUlitimaExportacaoControle("crescevendas_controle_cuponsdiario", filial);
            // With no recorded export date the method returns true without loading or sending
            // anything, so such a branch is skipped silently.
            if (!dataUltimaExportacao.HasValue) return true;

            // The real-time logger is only passed on to the repository; this method writes nothing
            // to it.
            var lote = _cupomRepository.LoteCuponsNaoEnviados(filial, TipoIntegracao.CRESCEVENDAS, dataUltimaExportacao.Value, realTimeLogger);
            await _cuponsDiarioService.ProcessarExportacaoManualLote(lote);

            return true;
        }
    }
}
