using System.Collections.Generic;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel pelo fornece os métodos referentes a Consulta de Pedidos
    /// </summary>
    [RoutePrefix("api/ConsultaPedido")]
    public class ConsultaPedidoController : LogServidorController
    {
        /// <summary>
        /// Rota de uso do método
        /// /api/ConsultaPedido/Get?filial={numerofilial}&amp;data={data}
        /// </summary>
        /// <returns>Lista dos dados encontrados</returns>
        public List<ConsultasSG> Get(int filial, string data)
        {
            return ConsultasSG.ConsultaPedido(filial, data);
        }
    }
}
