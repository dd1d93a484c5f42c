/*
 * Authenticates a UsuarioWebService posted in the body and answers with a new token as JSON, or
 * with 400 carrying the error content from RetornoHttpException.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model;
using DorveTo.Model.Seguranca;
using EvneNex.Model;

namespace DorveTo.Seguranca.Controllers
{
    [RoutePrefix("api/Seguranca/Autenticar")]
    public class AutenticarController : LogServidorController
    {
        [HttpPost]
        public IHttpActionResult Post([FromBody] UsuarioWebService usuario)
        {
            HttpResponseMessage response = null;
            try
            {
                // Both a null body and a failed Valido check are thrown as RetornoHttpException,
                // so one catch block builds the 400 reply.
                if (usuario == null)
                    throw new RetornoHttpException("Usuário e senha não informado.");

                if(usuario.Valido())
                {
                    response = new HttpResponseMessage(HttpStatusCode.OK);
                    response.Content = new StringContent(BaseModel.ToJson(Token.RecuperarNovo(usuario.Id)), Encoding.UTF8, "application/json");
                    return ResponseMessage(response);
                }

                throw new RetornoHttpException("Usuário ou senha não inválido.");
            }
            catch(RetornoHttpException res)
            {
                response = new HttpResponseMessage(HttpStatusCode.BadRequest);
                response.Content = res.TrataErro();
                return ResponseMessage(response);
            }
            catch(Exception)
            {
                // Any other exception is rethrown with its stack intact and left to the Web API
                // pipeline.
                throw;
            }
        }
    }
}
