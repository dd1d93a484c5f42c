/*
 * Forwards two GET routes under api/Sgr/Carga to the injected cargas repository and returns its
 * DataSet unchanged. Data/{cnpj} calls DataUltExportacao, and TipoCarga/{tipocarga}/{cnpj} calls
 * CargasSgrApi with the load type bound from the route into EtipoCarga. No error handling is added
 * here, so repository exceptions reach the framework.
 */
using System.Data;
using System.Threading.Tasks;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Enuns.SGRApi;
using DorveTo.Interfaces.SGRApi.Cargas;

namespace DorveTo.Controllers.SGRApi.Cargas
{
    [RoutePrefix("api/Sgr/Carga")]
    public class CargasSgController : LogServidorController
    {
        private readonly ICargasSgrApiRepository _cargasSgrApiRepository;
        public CargasSgController(ICargasSgrApiRepository cargasSgrApiRepository) =>  _cargasSgrApiRepository = cargasSgrApiRepository;


        [HttpGet]
        [Route("Data/{cnpj}")]

        public async Task<DataSet> BuscarPedidosSG(string cnpj = "1")
                                                                 => await _cargasSgrApiRepository.DataUltExportacao(cnpj);

        [HttpGet]
        [Route("TipoCarga/{tipocarga}/{cnpj}")]

        public async Task<DataSet> BuscarClientesSg(EtipoCarga tipocarga, string cnpj = "1")
                                                                 => await _cargasSgrApiRepository.CargasSgrApi(tipocarga, cnpj);
    }
}
