/*
 * Receives a VersaoSelfDto body for a store and register taken from the route and passes it to
 * VersaoSelfDto.EnviaVersao.
 */
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller da rota api/EnviaVersaoSelf
    /// </summary>
    [RoutePrefix("api/EnviaVersaoSelf")]
    public class EnviaVersaoSelfPdvController : LogServidorController
    {
        /// <summary>
        /// /api/EnviaVersaoSelf/enviar/{loja}/{caixa}
        /// </summary>
        [HttpPost]
        [Route("enviar/{loja}/{caixa}")]
        public IHttpActionResult EnviaVersaoSelf([FromBody] VersaoSelfDto dados, int loja, int caixa)
        {
            // A null body gives 400; otherwise the reply is 200 carrying the bool, even when it is
            // false.
            if(dados == null)
                return BadRequest("Dados não informados.");

            bool retorno = VersaoSelfDto.EnviaVersao(dados, loja, caixa);
            return Ok(retorno);
        }
    }
}
