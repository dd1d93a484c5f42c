/*
 * Holds one order line together with its order, customer and product data as a plain data carrier
 * of get/set properties with no logic. Flags such as Cancelado and Impresso are stored as integers
 * rather than booleans, and monetary and quantity fields use decimal.
 */
using System.Web;
using DorveTo.Model.SGRApi;

namespace DorveTo.Model.SGRApi.Pedidos
{
    public class Pedido
    {
        public int Pv1Cod { get; set; }
        public int Ndav { get; set; }
        public int NpreVenda { get; set; }
        public string NPedidoCompraCliente { get; set; }
        public int Cancelado { get; set; }
        public string CodProduto { get; set; }
        public decimal Pv2Desconto { get; set; }
        public int Empresa { get; set; }
        public string DescProduto { get; set; }
        public decimal Quantidade { get; set; }
        public decimal ValorUnitario { get; set; }
        public decimal TotalItem { get; set; }
        public string CodCliente { get; set; }
        public string NomeCliente { get; set; }
        public string CodBarra { get; set; }
        public int Impresso { get; set; }
        public string Cupom { get; set; }
        public string IfoodObs { get; set; }
    }
}
