using ZenriVan.Enums;
using ZenriVan.Models;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ICresceVendasExportacaoCupomService
    {
        Task<int> ProcessarExportacaoManualCupom(Cupom cupom, TipoExportacaoDados tipoExportacaoDados);
    }
}
