using System.Data;
using System.Threading.Tasks;

namespace DorveTo.Interfaces.SGRApi.Pedidos
{
    public interface IPedidosSgrApiService
    {
        Task<DataSet> TrazerPedido(long nPedido, string empresa, int tipoImportacaoPedido);
    }
}
