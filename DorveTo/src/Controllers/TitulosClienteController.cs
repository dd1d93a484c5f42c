using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;

namespace DorveTo.Controllers
{
[RoutePrefix("api/TitulosCliente")]
    public class TitulosClienteController : ApiController
    {

        // GET: api/TitulosCliente/5
        public List<TitulosCliente> Get(long id)
        {
            // Without a branch, filial 0 and a null third argument are passed.
            return TitulosCliente.Titulos(id,0,null);
        }


        // GET: api/TitulosCliente/5
        public List<TitulosCliente> Get(long id, int filial)
        {
            return TitulosCliente.Titulos(id, filial, null);
        }

        public List<TitulosCliente> Get(long id,double vlrPagamento,int CodFinalizadora)
        {
            // GET form of settlement. It has no title list, caixa or operator, so an empty string
            // and zeros are passed.
            return TitulosCliente.BaixaTitulos(id, vlrPagamento,CodFinalizadora,"",0,0);
        }

        // POST: api/TitulosCliente
        [HttpPost, AcceptVerbs("POST")]
        public List<TitulosCliente> upload([FromBody]DadosTX Arquivo)
        {
            try
            {
                // Every field arrives as a string. A null field converts to 0, and non-numeric
                // text throws, is logged and yields null. VlrPagamento is parsed with the server's current
                // culture, so its decimal separator must match that culture.
                return TitulosCliente.BaixaTitulos(Convert.ToInt64(Arquivo.CodigoCliente), Convert.ToDouble(Arquivo.VlrPagamento), Convert.ToInt32(Arquivo.CodFinalizadora),Arquivo.JsonTitulosBaixar,Convert.ToInt32(Arquivo.Caixa),Convert.ToInt32(Arquivo.OperadorID));
            }
            catch(Exception ex)
            {
                EvneNex.Util.CriarLog("Erro:" + ex.Message + " / " + ex.StackTrace, "TitulosClienteController", "upload");
                return null;
            }
            
        }
        
    }
    /// <summary>
    /// Declared at namespace level, apart from the DadosTX classes nested in other controllers.
    /// </summary>
    public class DadosTX
    {
        public string CodigoCliente { get; set; }
        public string VlrPagamento { get; set; }
        public string CodFinalizadora { get; set; }
        public string JsonTitulosBaixar { get; set; }
        public string TipoArquivo { get; set; }
        public string Caixa { get; set; }
        public string OperadorID { get; set; }
    }
}
