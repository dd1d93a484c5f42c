/*
 * Internal contract for saving a purchase order, implemented by PedidoCompraController.
 */
using MideZo.Models.Geral;
using MideZo.Models.Comercial;

namespace MideZo.Interfaces.Pedidos
{
    internal interface IPedidoCompraController
    {
        void Salvar(MPedidoCompra pedido);

    }
}
