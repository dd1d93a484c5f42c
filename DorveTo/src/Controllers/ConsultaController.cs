/*
 * Exposes Get actions over the RV range of a register and branch, passing each straight to the
 * ConsultaFaixa model; Web API picks the overload from the query parameters present.
 */
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    /// <summary>
    /// Controller responsavel por fornecer os metodos referentes a faixa RV do pdv/caixa
    /// </summary>
    [RoutePrefix("api/Consulta")]
    public class ConsultaController : ApiController
    {
        /// <summary>
        /// /api/consulta/Get?id=1&amp;caixa=4&amp;filial=2
        /// </summary>
        public ConsultaFaixa Get()
        {
            // With no parameters nothing is queried and the response body is null.
            return null;
        }

        public ConsultaFaixa Get(long id, int caixa, int filial, int reserva = 0)
        {
            // Any id other than 1 yields null.
            if (id == 1)
            {
                return Model.ConsultaFaixa.ProcessarFaixa(caixa, filial, reserva);
            }

            return null;
        }

        public bool Get(int caixa, int filial, string serie, long inicial, long final, string tipo)
        {
            return  Model.ConsultaFaixa.AtualizarStatusFaixa(caixa, filial, serie, inicial, final, tipo);
        }
    }
}
