/*
 * Extends IExporter with an awaitable single-coupon send that returns an OKResponse.
 */
using ZenriVan.Models.Mercafacil;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.Mercafacil
{
    public interface ICuponsExporter:IExporter
    {

        Task<OKResponse> EnviarCupomSincrono(Models.Cupom cupom);

    }
}
