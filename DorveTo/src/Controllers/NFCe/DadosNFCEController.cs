/*
 * Serves NFCe data over GET for a company, a date and a caixas string that defaults to "000".
 */
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;
using System.Web.Http;

namespace DorveTo.Controllers.NFCe
{
    public class DadosNFCEController : LogServidorController
    {
        [HttpGet, Route("api/DadosNFCe")]
        public DadosNFCE Get()
        {
            return null;
        }

        [HttpGet, Route("api/DadosNFCe/{empresa}/{data}/{caixas}")]
        public DadosNFCE Get(int empresa, string data, string caixas = "000")
        {
            // RetornaDados takes caixas before data, the reverse of the route order.
            return DadosNFCE.RetornaDados(empresa, caixas, data);
        }
    }
}
