/*
 * OWIN middleware that turns away requests whose declared Content-Length is over 10 MB, before any
 * later component runs. Oversized requests get a 413 JSON reply. All other requests go to the next
 * delegate unchanged. The extension method registers it in the app pipeline.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Owin;
using Owin;
using EvneNex;

namespace DorveTo.Middleware
{
    public class RequestSizeLimitMiddleware
    {
        private readonly Func<IDictionary<string, object>, Task> _next;
        
        // Limite de 10MB para requisições (DoS Prevention)
        private const long MAX_REQUEST_BODY_SIZE = 10 * 1024 * 1024; 

        public RequestSizeLimitMiddleware(Func<IDictionary<string, object>, Task> next)
        {
            _next = next;
        }

        public async Task Invoke(IDictionary<string, object> environment)
        {
            var context = new OwinContext(environment);
            var request = context.Request;

            string contentLengthHeader = request.Headers["Content-Length"];

            // A missing header or a non-numeric one skips the check, so such requests always reach
            // the next component.
            if (!string.IsNullOrEmpty(contentLengthHeader) && long.TryParse(contentLengthHeader, out long contentLength))
            {
                // The limit is strict: 10485760 bytes passes and 10485761 is rejected.
                if (contentLength > MAX_REQUEST_BODY_SIZE)
                {
                    Util.CriarLog($"Requisição rejeitada: Content-Length={contentLength} bytes excede limite de {MAX_REQUEST_BODY_SIZE} bytes. Path={request.Path}", nameof(RequestSizeLimitMiddleware), nameof(Invoke));
                    
                    context.Response.StatusCode = 413; // HTTP 413 Payload Too Large
                    context.Response.ContentType = "application/json";
                    byte[] buffer = Encoding.UTF8.GetBytes("{\"error\": \"Payload Too Large\", \"message\": \"O tamanho da requisição excede o limite máximo permitido de 10MB.\"}");
                    await context.Response.Body.WriteAsync(buffer, 0, buffer.Length);
                    // Returning without calling _next ends the pipeline for this request.
                    return;
                }
            }

            await _next(environment);
        }
    }

    public static class RequestSizeLimitMiddlewareExtensions
    {
        public static IAppBuilder UseRequestSizeLimit(this IAppBuilder app)
        {
            // Components registered earlier run first, so this must be added before any component
            // that reads the body.
            return app.Use<RequestSizeLimitMiddleware>();
        }
    }
}
