/*
 * Passes the pedido request (number, company and import type) to the injected repository
 * asynchronously and returns its DataSet unchanged, without adding any logic.
 */
using System.Data;
using System.Threading.Tasks;
using DorveTo.Interfaces.SGRApi.Pedidos;

namespace DorveTo.Services.SGRApi.Pedidos
{
    public class PedidosSgrApiService : IPedidosSgrApiService
    {
        private readonly IPedidosSgrApiRepository _pedidosSgrApiRepository;

        public PedidosSgrApiService(IPedidosSgrApiRepository pedidosSgrApiRepository)
        {
            _pedidosSgrApiRepository = pedidosSgrApiRepository;
        }

        public async Task<DataSet> TrazerPedido(long nPedido, string empresa, int tipoImportacaoPedido)
        {
            return await _pedidosSgrApiRepository.TrazerPedido(nPedido,empresa,tipoImportacaoPedido);
        }
    }
}
