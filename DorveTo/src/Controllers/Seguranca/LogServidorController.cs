/*
 * Base controller whose PrepararResult runs an action and maps the outcome to an HTTP response. An
 * invalid model state gives 422 before the action runs; otherwise the result is returned with 200.
 * CamposInvalidosException gives 422 and any other BusinessException gives 400. HttpPostException
 * passes on the upstream status and JSON body, and any other exception gives 500 with the error
 * wrapped in BusinessExceptionResponse.
 */
using ZenriVan.Exceptions;
using Newtonsoft.Json;
using System;
using System.Net;
using System.Net.Http;
using DorveTo.Model.Responses;

namespace DorveTo.Controllers.Seguranca
{
    public class LogServidorController : System.Web.Http.ApiController
    {

        protected HttpResponseMessage PrepararResult<T>(Func<T> action)
        {
            try
            {

                if (ModelState.IsValid == false)
                {
                    return Request.CreateResponse((HttpStatusCode)422, new CamposInvalidosExceptionResponse(ModelState));
                }

                return Request.CreateResponse(HttpStatusCode.OK, action());
            }
            catch (BusinessException e)
            {
                HttpResponseMessage response = null;

                // The subtype check sits inside the BusinessException handler, so field errors
                // raised by the action share the 422 status used for model-state errors.
                if (e is CamposInvalidosException)
                {
                    response = Request.CreateResponse((HttpStatusCode)422, new BusinessExceptionResponse(e));
                }
                else
                {
                    response = Request.CreateResponse(HttpStatusCode.BadRequest, new BusinessExceptionResponse(e));
                }

                return response;
            }
            catch (HttpPostException httpPostException)
            {
                // The stored JSON text is parsed back into an object, so it is serialized as JSON
                // again rather than as a quoted string.
                return Request.CreateResponse(httpPostException.GenericResponse.StatusCode, JsonConvert.DeserializeObject(httpPostException.GenericResponse.JsonResponse));
            }
            catch (Exception e)
            {
                return Request.CreateResponse(HttpStatusCode.InternalServerError, new BusinessExceptionResponse(e));
            }
        }
    }
}
