using System.Data;
using System.Threading.Tasks;

namespace DorveTo.Interfaces.SGRApi.Pedidos
{
    public interface IPedidosSgrApiRepository
    {
        Task<DataSet> TrazerPedido(long nPedido, string cnpj, int tipoImportacaoPedido);
    }
}
