/*
 * Declares one asynchronous automatic coupon export for a filial, returning a bool.
 */
using System.Threading.Tasks;

namespace ZenriVan.Interfaces
{
    public interface IExportacaoCupomAutomaticoService
    {
        Task<bool> ProcessarExportacaoAutomatica(int filial);
    }
}
