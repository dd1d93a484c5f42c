/*
 * Re-exports a branch's unsent coupons, reading the same daily control record that the automatic
 * coupon export keeps. The saved date and the branch go to the repository to select the coupons.
 * The whole list is then handed to the export service's batch method in one call. Errors are not
 * caught here, so any failure reaches the caller.
 */
#region

using System.Threading.Tasks;
using ZenriVan.DatabaseLoggers;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;

#endregion

namespace ZenriVan.Services.iDever.v1.Cargas
{
    public class CuponsNaoEnviadosService
    {
        private readonly ICupomRepository _cupomRepository;
        private readonly IExportacaoCupomIdeverService _cuponsService;
        private readonly RenveLio.Logging.IGalnoNor _logger;
        private readonly IControleRepository _controleRepository;

        public CuponsNaoEnviadosService(ICupomRepository cupomRepository, IExportacaoCupomIdeverService cuponsService, RenveLio.Logging.IGalnoNor logger,
            IControleRepository controleRepository)
        {
            _cupomRepository = cupomRepository;
            _cuponsService = cuponsService;
            _logger = logger;
            _controleRepository = controleRepository;
        }

        public async Task<bool> ProcessarCuponsNaoEnviados(int filial, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            var dataUltimaExportacao = _controleRepository.BuscarDataUlitimaExportacaoControle("idever_controle_cuponsdiario", filial);

            // A branch with no saved control date has nothing to compare against, so the call ends
            // as a success without loading anything.
            if (dataUltimaExportacao == null)
            {
                return true;
            }

            var listaCupons = _cupomRepository.LoteCuponsNaoEnviados(filial, TipoIntegracao.IDEVER,
                dataUltimaExportacao.Value, realTimeLogger);

            await _cuponsService.ProcessarExportacaoManualLote(listaCupons);

            return true;
        }
    }
}
