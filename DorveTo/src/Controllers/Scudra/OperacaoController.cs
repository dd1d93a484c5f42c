/*
 * Holds two authenticated controllers, both derived from SegurancaController: OperacaoController
 * saves a purchase order sent by PUT, and PedidoController deletes an order by id. Each action
 * builds an HttpResponseMessage. When an operation is refused, the object's Inconsistencias list
 * is serialized to JSON as the body, so the caller sees the reasons. The try/catch blocks only
 * rethrow, leaving exceptions to the framework.
 */
using RenveLio.Entities;
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Scudra;
using EvneNex;
using EvneNex.Model;

namespace DorveTo.Controllers.Scudra
{
    public class OperacaoController : SegurancaController
    {
        public IHttpActionResult Put([FromBody] PedidoCompraScudra pedidoCompraScudra)
        {
            
            try
            {
                HttpResponseMessage retorno;
                // Attributes are checked before Gravar runs, so an invalid order gets 400 without
                // any save attempt.
                if (pedidoCompraScudra.PossuiAtributosValidos())
                {
                    if (pedidoCompraScudra.Gravar())
                    {
                        // A successful save returns 201 with no body.
                        retorno = new HttpResponseMessage(HttpStatusCode.Created);
                    }
                    else
                    {
                        // Gravar returned false, so the inconsistencies it recorded are returned
                        // with 400.
                        retorno = new HttpResponseMessage(HttpStatusCode.BadRequest);
                        (retorno as HttpResponseMessage).Content = new StringContent(BaseModel.ToJson(pedidoCompraScudra.Inconsistencias), Encoding.UTF8, "application/json");
                    }

                }
                else
                {
                    retorno = new HttpResponseMessage(HttpStatusCode.BadRequest);
                    (retorno as HttpResponseMessage).Content = new StringContent(BaseModel.ToJson(pedidoCompraScudra.Inconsistencias), Encoding.UTF8, "application/json");
                }

                return this.ResponseMessage(retorno);

            }
            catch (Exception)
            {
                throw;
            }

        }
    }

    public class PedidoController : SegurancaController
    {

        [HttpDelete]
        public HttpResponseMessage Delete(int id)
        {
            
            try
            {
                HttpResponseMessage retorno;
                

                // RecuperaDadosErp(id) loads the ERP order; a non-positive IdPedidoDorvaTro after
                // loading is treated as not found and leads to 404.
                OrderErpOrderScudra pedidoTransacao = new OrderErpOrderScudra();

                pedidoTransacao.RecuperaDadosErp(id);

                if (pedidoTransacao.IdPedidoDorvaTro > 0)
                {
                    // PermiteExclusao decides whether the order may be deleted; when it may not,
                    // its inconsistencies are returned with 400.
                    if (pedidoTransacao.PermiteExclusao())
                    {

                        //Passado ID e EMPRESA que representam as chaves primarias
                        Delivery.Excluir(pedidoTransacao.IdPedidoDorvaTro, pedidoTransacao.IdEmpresaPedidoSGLienar);

                        // A deletion returns 200 with no body.
                        return new HttpResponseMessage(HttpStatusCode.OK);
                    }
                    else
                    {
                        retorno = new HttpResponseMessage(HttpStatusCode.BadRequest);
                        (retorno as HttpResponseMessage).Content = new StringContent(BaseModel.ToJson(pedidoTransacao.Inconsistencias), Encoding.UTF8, "application/json");
                    }
                }
                else
                {
                    retorno = new HttpResponseMessage(HttpStatusCode.NotFound);
                    (retorno as HttpResponseMessage).Content = new StringContent(BaseModel.ToJson(pedidoTransacao.Inconsistencias), Encoding.UTF8, "application/json");
                }

                return retorno;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
