/*
 * Relative SGWeb routes for the quotation integration. They are appended to Http.BaseUrl and
 * filled with String.Format: {0} is the company, which PedidoCompra supplies as its CNPJ, {1} is
 * the quotation number, and {2} is the order number or status.
 */
namespace MideZo.Model.SGWeb.Cotacao
{

    public class EndPoint
    {
        public const string POST_COTACAO = "/terceiros/cotacoes-etl/empresas/{0}";

        public const string DELETE_COTACAO = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}";

        public const string POST_FORNECEDOR = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/fornecedores/incluir";

        public const string DELETE_FORNECEDOR = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/fornecedores/excluir";

        public const string POST_ITEM = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/itens/incluir";

        public const string DELETE_ITEM = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/itens/excluir";

        public const string PUT_STATUS_COTACAO = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/status/{2}";

        public const string POST_PEDIDO_COMPRA = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/pedidos";

        /// <summary>
        /// {2} is the order number; PedidoCompra passes its Numero here.
        /// </summary>
        public const string DELETE_PEDIDO_COMPRA = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/pedidos/{2}";

        public const string DELETE_PEDIDO_COMPRA_ITEM = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/pedidos/{2}/itens/excluir";

        public const string POST_PEDIDO_COMPRA_ITEM = "/terceiros/cotacoes-etl/empresas/{0}/cotacoes/{1}/pedidos/{2}/itens/incluir";

        /// <summary>
        /// Has no placeholders; CotacaoPreco appends pagination and filter query parameters to it.
        /// </summary>
        public const string GET_PRECOS_PENDENTES = "/terceiros/cotacoes-etl/lancamentos/status/nao-integrado";

        /// <summary>
        /// CotacaoPreco sends the item list to this route with a PUT.
        /// </summary>
        public const string POST_PRECOS_COTACAO = "/terceiros/cotacoes-etl/lancamentos/status/integrado";
    }
}
