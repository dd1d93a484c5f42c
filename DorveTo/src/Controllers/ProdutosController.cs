/*
 * Maps HTTP verbs onto Produto's static lookups and its instance persistence methods. Put and
 * Delete first look the product up by code and answer 404 when none is found.
 */
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Model;
using EvneNex.Model;

namespace DorveTo.Controllers
{
    [RoutePrefix("api/Produtos")]
    public class ProdutosController : ApiController
    {
        public List<Produto> Get()
        {
            return Produto.Todos(10);
        }

        public Produto Get(long id)
        {
            return Produto.LocalizarPorCodigo(id);
        }

        /// <summary>
        /// The same instance is returned after Gravar, so any values Gravar sets on it reach the
        /// client.
        /// </summary>
        public Produto Post([FromBody] Produto produto)
        {
            produto.Gravar();

            return produto;
        }

        [HttpPost]
        [Route("PesquisarPorCriterio")]
        public List<Produto> PesquisarPorCriterio(List<ParametroBusca> parametros)
        {
            return Produto.LocalizarPorParametros(parametros);
        }

        /// <summary>
        /// Answers 404 when no product has the code, 200 when AtualizarAtributos returns true, and
        /// 304 Not Modified when it returns false.
        /// </summary>
        public HttpResponseMessage Put(int id, [FromBody] Produto values)
        {
            var prod = Produto.LocalizarPorCodigo(id);
            var retorno = new HttpResponseMessage(HttpStatusCode.NotFound);

            if (prod != null)
            {
                retorno = new HttpResponseMessage(prod.AtualizarAtributos(values) ? HttpStatusCode.OK : HttpStatusCode.NotModified);
            }

            return retorno;
        }

        public HttpResponseMessage Delete(int id)
        {
            var prod = Produto.LocalizarPorCodigo(id);

            var retorno = new HttpResponseMessage(HttpStatusCode.NotFound);

            if (prod != null)
            {
                // Excluir runs before the 200 response is built; if it throws, the exception
                // escapes the action and no 200 is sent.
                prod.Excluir();
                retorno = new HttpResponseMessage(HttpStatusCode.OK);
            }

            return retorno;
        }
    }
}
