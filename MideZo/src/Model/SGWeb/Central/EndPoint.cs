/*
 * Holds relative paths of the remote API that are appended to Http.BaseUrl. Paths containing {0}
 * are filled in by string.Format; for example, POST_ITEM with central 42 gives
 * /terceiros/central-etl/42/itens/incluir.
 */
namespace MideZo.Model.SGWeb.Central
{
    public class EndPoint
    {
        // **** CENTRALCONTROLLER *************************////
        public const string POST_CENTRAL = @"/terceiros/central-etl/";

        public const string DELETE_CENTRAL = @"/terceiros/central-etl/{0}";
        // **** END CENTRALCONTROLLER *******************////

        // **** CLIENTECONTROLLER ***************************//
        public const string POST_ASSOCIADO = @"/terceiros/central-etl/{0}/clientes/incluir";

        public const string POST_EXCLUIR_ASSOCIADO = @"/terceiros/central-etl/{0}/clientes/excluir";
        // **** END CLIENTECONTROLLER ********************//

        // **** ITEMCONTROLLER ********************//
        public const string POST_ITEM = @"/terceiros/central-etl/{0}/itens/incluir";

        /// <summary>
        /// Receives a JSON array holding only the product's internal code as the body, e.g. [123].
        /// </summary>
        public const string POST_EXCLUIR_ITEM = @"/terceiros/central-etl/{0}/itens/excluir";
        // **** END ITEMCONTROLLER ********************//


        // **** STATUSCONTROLLER ********************//
        public const string PUT_STATUS_CENTRAL = @"/terceiros/central-etl/{0}/status/{1}";
        // **** END STATUSCONTROLLER ********************//

        //**** ITENSCONTROLLER ********************//
        public const string GET_LANCAMENTOS_PENDENTES = @"/terceiros/central-etl/lancamentos/status/nao-integrados";
        /// <summary>
        /// Has no placeholder; it is joined to the base URL with a plain {0}{1} format and receives
        /// the item list that was obtained from GET_LANCAMENTOS_PENDENTES.
        /// </summary>
        public const string PUT_ITENS_INTEGRADOS = @"/terceiros/central-etl/lancamentos/status/integrados";
        //**** END ITENSCONTROLLER ********************//
    }
}
