using System.Net;
using System.Net.Http;
using System.Web.Http;

namespace DorveTo
{
    /// <summary>
    /// An error that already carries the HTTP response to answer with (VendasController returns
    /// its Response as it is).
    /// </summary>
    public class CustomHTTPException : HttpResponseException
    {
        public CustomHTTPException(HttpResponseMessage response) : base(response) { }

        public CustomHTTPException(HttpStatusCode statusCode) : base(statusCode) { }
    }
}
