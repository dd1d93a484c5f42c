/*
 * Sends a byte body with the given content type and method, returns a T and passes the raw
 * response back through retornoWS.
 */
using System;

namespace CydeRo.Interfaces
{
    public interface IWebRequestService
    {
        T WRequest<T>(Uri uri, byte[] jsonDataBytes, string contentType, string method, ref string retornoWS, string strAuthorization = "", TimeSpan timeOut = default(TimeSpan)) where T : class;
    }
}
