/*
 * Exposes GET api/Sgr/Pedido/{npedido}/{cnpj}/{tipoImportacaoPedido} and forwards the three route
 * values to TrazerPedido on the injected service, returning its DataSet. Route values bind to
 * parameters regardless of case, so {npedido} fills nPedido.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Interfaces.SGRApi.Pedidos;

namespace DorveTo.Controllers.SGRApi.Pedidos
{
    [RoutePrefix("api/Sgr")]
    public class PedidosSgController : LogServidorController
    {
        private readonly IPedidosSgrApiService _pedidosSgrApiService;
        public PedidosSgController(IPedidosSgrApiService pedidosSgrApiService) => _pedidosSgrApiService = pedidosSgrApiService;


        [HttpGet]
        [Route("Pedido/{npedido}/{cnpj}/{tipoImportacaoPedido}")]
        public async Task<DataSet> BuscarPedidosSG(int nPedido, string cnpj, int tipoImportacaoPedido)
                                                                 => await _pedidosSgrApiService.TrazerPedido(nPedido, cnpj, tipoImportacaoPedido);


    }
}
