/*
 * Declares iDever coupon export in the same shape as IExportacaoCupomService, except that
 * single-coupon calls return an EnvioCupomResponse instead of an int; lots still yield a List of
 * ints.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ZenriVan.Enums;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Responses;

namespace ZenriVan.Interfaces.iDever
{
    public interface IExportacaoCupomIdeverService
    {
        Task<EnvioCupomResponse> ProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados);

        /// <summary>
        /// Returns the response paired with an int in a tuple.
        /// </summary>
        Task<(EnvioCupomResponse, int)> ExportarCupomCancelamentoManual(Cupom cupom,
            TipoExportacaoDados tipoExportacaoDados);

        Task<EnvioCupomResponse> ProcessarExportacaoManualCupomPendente(Cupom cupom, TipoExportacaoDados tipoExportacaoDados);
        Task<List<int>> ProcessarExportacaoManualLote(IEnumerable<Cupom> lote);
        Task<List<int>> ProcessarExportacaoManualPendetesLote(IEnumerable<Cupom> lote);
    }
}
