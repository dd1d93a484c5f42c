/*
 * Exception for a failed HTTP request that keeps the whole GenericResponse. Its message is built
 * from the URL, request body and JSON response, placed on separate lines.
 */
using ZenriVan.Models;
using System;

namespace ZenriVan.Exceptions
{
    public class HttpPostException : Exception
    {
        public HttpPostException(GenericResponse genericResponse) : base(string.Concat("Erro ao realizar request no url '", genericResponse.Url, "'\n", "RequestBody: ", genericResponse.RequestBody, "\nResponse: ", genericResponse.JsonResponse))
        {
            GenericResponse = genericResponse;
        }

        public GenericResponse GenericResponse { get; private set; }
    }
}
