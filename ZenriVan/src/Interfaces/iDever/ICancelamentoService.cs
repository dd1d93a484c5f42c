/*
 * Declares the iDever export of pending cancelled coupons for a filial, asynchronous with a bool
 * result.
 */
using System.Threading.Tasks;
using ZenriVan.Models;

namespace ZenriVan.Interfaces.iDever
{
    public interface ICancelamentoService
    {
        Task<bool> ExportarCuponsCanceleadosPendentes(int filial);
    }
}
