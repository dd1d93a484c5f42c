/*
 * Declares manual coupon export, for one Cupom sent directly or from the pending queue with a
 * TipoExportacaoDados choice and an int result, and for whole lots of either kind, which yield a
 * List of ints.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ZenriVan.Enums;
using ZenriVan.Models;

namespace ZenriVan.Interfaces
{
    public interface IExportacaoCupomService
    {
        Task<int> ProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados);
        Task<int> ProcessarExportacaoManualCupomPendente(Cupom cupom, TipoExportacaoDados tipoExportacaoDados);
        Task<List<int>> ProcessarExportacaoManualLote(IEnumerable<Cupom> lote);
        Task<List<int>> ProcessarExportacaoManualPendetesLote(IEnumerable<Cupom> lote);
    }
}
