using System.Collections.Generic;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel pelo fornece os métodos referentes a Consultas Faixa RV
    /// </summary>
    [RoutePrefix("api/ConsutaSGFaixaRV")]
    public class ConsutaSGFaixaRVController : LogServidorController
    {
        /// <summary>
        /// /api/ConsutaSGFaixaRV/buscar/66/1/1/2012-02-12/0
        /// </summary>
        /// <returns>Lista de FaixaRV</returns>
        [HttpGet]
        [Route("buscar/{filial}/{caixa}/{serie}/{data}/{rvatual}")]
        public List<FaixaRV> Get(int filial, int caixa, int serie, string data, int rvatual = 0)
        {
            if (rvatual == 0)
                return FaixaRV.ConsultaFaixaRV(filial, caixa, serie, data);

            return FaixaRV.ConsultaRV_Faixa(filial, caixa, serie, data, rvatual);
        }
    }
}
