/*
 * Routes GET requests for customer data: the cpfcnpj/filial overload delegates to
 * DadosCliente.Processar_Dados_Cliente, while the id overload returns null for every id.
 */
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;

namespace DorveTo.Controllers
{
[RoutePrefix("api/DadosCliente")]
    public class DadosClienteController : ApiController
    {

        // GET: api/DadosCliente/5
        public DadosCliente Get(long id)
        {
            return null;
        }


        // GET: api/DadosCliente/5
        public DadosCliente Get(string cpfcnpj,int filial)
        {
            return DadosCliente.Processar_Dados_Cliente(cpfcnpj,filial);
        }

    }
}
