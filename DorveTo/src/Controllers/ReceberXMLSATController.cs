/*
 * Receives a SAT XML payload as WsSATDto and delegates it to a ReceberXMLSATService built in the
 * constructor. On success it stamps Monitoramento.DataHoraUltimaNfceProcessada with the current
 * time and returns a new retWsLinear. When the service returns false, or throws, the action
 * returns null; an exception is logged with its message and stack trace first.
 */
using System;
using System.Net.Http;
using System.Web.Http;
using DorveTo.DTO;
using DorveTo.Interfaces.SAT;
using DorveTo.Model;
using DorveTo.Model.Interfaces.SAT;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    [RoutePrefix("api/receberxmlsat")]
    public class ReceberXMLSATController : ApiController, IReceberXMLSATController
    {
        /// <summary>
        /// Web API creates one controller per request, so each request gets its own service
        /// instance.
        /// </summary>
        private readonly IReceberXMLSATService _ReceberXMLSATService;

        public ReceberXMLSATController()
        {
            _ReceberXMLSATService = new ReceberXMLSATService();
        }

        // POST api/<controller>
        [HttpPost, AcceptVerbs("POST")]
        public retWsLinear Post([FromBody] WsSATDto Arquivo)
        {
            try
            {
                retWsLinear Ret = new retWsLinear();

                if (_ReceberXMLSATService.Processar(Arquivo))
                {
                    Monitoramento.DataHoraUltimaNfceProcessada = DateTime.Now;
                    return Ret;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, nameof(ReceberXMLSATController), nameof(Post));

                return null;
            }
        }
    }
}
