using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using GalnoNor.Models;
using GalnoNor.Services;
using Microsoft.Owin;
using Owin;
using EvneNex;

namespace DorveTo.Middleware
{
    /// <summary>
    /// Middleware para logar automaticamente todas as requisições HTTP
    /// Captura dados da requisição (URL, método, body) e da response, com controller e action
    /// </summary>
    public class RequestLoggingMiddleware
    {
        /// <summary>
        /// OWIN constructs this with the next component of the pipeline, and each request is
        /// forwarded to it.
        /// </summary>
        private readonly Func<System.Collections.Generic.IDictionary<string, object>, Task> _next;
        private const int MAX_BODY_SIZE = 50000; // 50KB - limite para ler o body
        /// <summary>
        /// LOG_LIMIT counts characters, while the other two limits are compared with byte counts.
        /// For example, a 40,000-byte request body is read, but only its first 5,000 characters are
        /// logged.
        /// </summary>
        private const int LOG_LIMIT = 5000; // 5KB - limite no log final (deve ser menor que MAX_BODY_SIZE)
        private const long MAX_RESPONSE_SIZE = 100000; // 100KB - limite para response body

        public RequestLoggingMiddleware(Func<System.Collections.Generic.IDictionary<string, object>, Task> next)
        {
            _next = next;
        }

        public async Task Invoke(System.Collections.Generic.IDictionary<string, object> environment)
        {
            var context = new OwinContext(environment);
            var request = context.Request;
            var response = context.Response;
            // A new id for every request. Both log entries of the request share it.
            var correlationId = Guid.NewGuid().ToString();
            var stopwatch = Stopwatch.StartNew();

            // Definir correlation ID
            StructuredLogger.SetCorrelationId(correlationId);

            // Capturar dados básicos da requisição
            var method = request.Method;
            var path = request.Path.ToString();
            var queryString = request.QueryString.ToString();
            var userAgent = request.Headers.Get("User-Agent");
            var contentType = request.ContentType ?? "";
            var remoteIpAddress = GetRemoteIpAddress(context);

            // Tentar ler request body (apenas se for POST, PUT, PATCH e não for muito grande)
            string requestBody = null;
            // Bodies are read only for these verbs; for all others requestBody stays null.
            if (method == "POST" || method == "PUT" || method == "PATCH")
            {
                try
                {
                    requestBody = await ReadRequestBodyAsync(request);
                }
                catch (OutOfMemoryException ex)
                {
                    Util.CriarLog($"OUT OF MEMORY ao ler request body: {ex.Message}", "RequestLoggingMiddleware", "Invoke", err: true);
                    // The request continues; only the logged body is replaced by this marker.
                    requestBody = "[Erro: Body muito grande para processar]";
                    // Forçar limpeza de memória
                    GC.Collect(2, GCCollectionMode.Forced, true);
                }
                catch (Exception ex)
                {
                    Util.CriarLog($"Erro ao ler request body: {ex.Message}", "RequestLoggingMiddleware", "Invoke");
                    requestBody = "[Erro ao ler body]";
                }
            }

            // Extrair controller e action da URL
            var (controller, action) = ExtractControllerAction(path);

            // Log inicial da request com dados da API
            StructuredLogger.LogEstruturado(
                nivel: LogLevel.Information,
                modulo: StructuredLogger.Modulo.Outros,
                mensagem: $"Request iniciada: {method} {path}",
                cdEmpresa: null,
                correlationId: correlationId,
                tipoOperacao: method,
                servico: controller,
                operacao: method,
                duracaoMs: null,
                exception: null,
                contexto: new
                {
                    path = path,
                    queryString = string.IsNullOrEmpty(queryString) ? null : queryString,
                    userAgent = userAgent,
                    contentType = contentType,
                    remoteIpAddress = remoteIpAddress,
                    action = action,
                    requestBody = requestBody
                }
            );

            // Capturar response body usando um MemoryStream para interceptar
            var originalBodyStream = response.Body;
            // Declared outside the try so the outer OutOfMemory handler can dispose it and restore
            // the stream.
            MemoryStream responseBody = null;
            try
            {
                responseBody = new MemoryStream();
                // The whole downstream response is buffered in memory. Nothing reaches the client
                // until the copy below.
                response.Body = responseBody;

                // Kept so the finally block can log the failure and raise the level to Error.
                Exception requestException = null;
                try
                {
                    // Executar próximo middleware/controller
                    await _next(environment);
                }
                catch (OutOfMemoryException ex)
                {
                    requestException = ex;
                    // Forçar limpeza antes de relançar
                    Util.CriarLog($"OUT OF MEMORY durante processamento: {ex.Message}", "RequestLoggingMiddleware", "Invoke", err: true);
                    GC.Collect(2, GCCollectionMode.Forced, true);
                    GC.WaitForPendingFinalizers();
                    GC.Collect(2, GCCollectionMode.Forced, true);
                    throw;
                }
                catch (Exception ex)
                {
                    requestException = ex;
                    // Without this rethrow the exception would end here, and the host would see a
                    // normal completion with whatever status was already set.
                    throw; //NAO REMOVER !!!!! 
                }
                finally
                {
                    // The duration covers the downstream pipeline only, not the reading and
                    // copying of the response.
                    stopwatch.Stop();

                    // Ler response body
                    try
                    {
                        string responseBodyText = null;
                        long responseSize = 0;
                        // An empty response copies nothing and is logged with size 0.
                        if (responseBody != null && responseBody.Length > 0)
                        {
                            responseSize = responseBody.Length;

                            // Limitar tamanho da leitura para evitar OutOfMemoryException
                            if (responseBody.Length < MAX_RESPONSE_SIZE)
                            {
                                try
                                {
                                    responseBody.Seek(0, SeekOrigin.Begin);
                                    // Ler apenas até LOG_LIMIT caracteres para evitar problemas de memória
                                    using (var reader = new StreamReader(responseBody, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 8192, leaveOpen: true))
                                    {
                                        // Ler apenas até LOG_LIMIT caracteres
                                        var buffer = new char[LOG_LIMIT];
                                        // At most 5,000 characters are read. A body of exactly
                                        // 5,000 characters also gets "...".
                                        var read = await reader.ReadBlockAsync(buffer, 0, LOG_LIMIT);
                                        responseBody.Seek(0, SeekOrigin.Begin);

                                        responseBodyText = new string(buffer, 0, read);
                                        // Adicionar indicador se foi truncado
                                        if (read == LOG_LIMIT)
                                        {
                                            responseBodyText += "...";
                                        }
                                    }
                                }
                                catch (OutOfMemoryException)
                                {
                                    // Se ainda assim der OutOfMemory, não logar o body
                                    responseBodyText = $"[Response muito grande para logar]";
                                    // Forçar limpeza de memória
                                    GC.Collect(2, GCCollectionMode.Forced, true);
                                }
                                catch (Exception ex)
                                {
                                    // Outros erros ao ler o stream
                                    Util.CriarLog($"Erro ao ler response body: {ex.Message}", "RequestLoggingMiddleware", "Invoke");
                                    responseBodyText = $"[Erro ao ler response]";
                                }
                            }
                            else
                            {
                                // Responses of 100,000 bytes or more are not decoded; only their
                                // size is logged.
                                responseBodyText = $"[Response muito grande: {responseSize} bytes]";
                            }

                            // Restaurar stream original e escrever response
                            // IMPORTANTE: Fazer isso ANTES de qualquer log pesado para evitar problemas de memória
                            responseBody.Seek(0, SeekOrigin.Begin);
                            // This runs in the finally block, so whatever was written before an
                            // exception is still sent to the client.
                            await responseBody.CopyToAsync(originalBodyStream);
                        }

                        // Log final da response com dados da API
                        var logLevel = response.StatusCode >= 400 || requestException != null
                            ? LogLevel.Error
                            : LogLevel.Information;

                        var statusCode = response.StatusCode;
                        var contentTypeResponse = response.ContentType ?? "";

                        // The response text is attached only when the status is 400 or higher.
                        StructuredLogger.LogEstruturado(
                            nivel: logLevel,
                            modulo: StructuredLogger.Modulo.Outros,
                            mensagem: requestException != null
                                ? $"Request falhou: {method} {path} - {requestException.Message}"
                                : $"Request concluída: {method} {path} - Status {statusCode}",
                            cdEmpresa: null,
                            correlationId: correlationId,
                            tipoOperacao: method,
                            servico: controller,
                            operacao: method,
                            duracaoMs: (int?)stopwatch.ElapsedMilliseconds,
                            exception: requestException,
                            contexto: new
                            {
                                path = path,
                                statusCode = statusCode,
                                contentType = contentTypeResponse,
                                action = action,
                                responseSize = responseSize,
                                responseBody = statusCode >= 400 ? responseBodyText : null // Apenas logar body em caso de erro
                            }
                        );
                    }
                    finally
                    {
                        // Garantir limpeza da memória e restauração do stream original
                        responseBody?.Dispose();
                        // Downstream writes went to the buffer; outer components must write to the
                        // real stream again.
                        response.Body = originalBodyStream;
                    }
                }
            }
            catch (OutOfMemoryException)
            {
                // Tratar OutOfMemory relançando sem logar (evita criar mais objetos)
                responseBody?.Dispose();
                // Disposing the MemoryStream a second time is harmless. Other exceptions are not
                // caught here, because the inner finally already restored the stream.
                response.Body = originalBodyStream;
                GC.Collect(2, GCCollectionMode.Forced, true);
                throw;
            }
        }

        /// <summary>
        /// Bodies are skipped only when Content-Length says more than 50,000 bytes. A missing or
        /// non-numeric header means the body is read anyway. Seek throws on a non-seekable stream;
        /// that ends in the generic catch, and its message is logged as the body.
        /// </summary>
        private async Task<string> ReadRequestBodyAsync(IOwinRequest request)
        {
            try
            {
                // Verificar se o body é muito grande pelo Content-Length header
                var contentLength = request.Headers.Get("Content-Length");
                if (!string.IsNullOrEmpty(contentLength) && long.TryParse(contentLength, out long length))
                {
                    if (length > MAX_BODY_SIZE)
                    {
                        return $"[Body muito grande: {length} bytes, limite: {MAX_BODY_SIZE}]";
                    }
                }

                // Ler o body de forma limitada
                request.Body.Seek(0, SeekOrigin.Begin);
                using (var reader = new StreamReader(request.Body, Encoding.UTF8, detectEncodingFromByteOrderMarks: true, bufferSize: 1024, leaveOpen: true))
                {
                    // Ler apenas até LOG_LIMIT caracteres
                    var buffer = new char[LOG_LIMIT];
                    var read = await reader.ReadBlockAsync(buffer, 0, LOG_LIMIT);
                    // Rewinds so Web API reads the body from the start.
                    request.Body.Seek(0, SeekOrigin.Begin);
                    var result = new string(buffer, 0, read);
                    // For example, a 12,000-character body is logged as its first 5,000 characters
                    // plus "...".
                    return read == LOG_LIMIT ? result + "..." : result;
                }
            }
            catch (OutOfMemoryException)
            {
                return "[Erro: Body muito grande para processar]";
            }
            catch (Exception ex)
            {
                return $"[Erro ao ler body: {ex.Message}]";
            }
        }

        /// <summary>
        /// The forwarding headers are consulted only when the connection has no remote address.
        /// From X-Forwarded-For, the first comma-separated entry is taken, trimmed.
        /// </summary>
        private string GetRemoteIpAddress(IOwinContext context)
        {
            // Tentar pegar o IP real (considerando proxies/load balancers)
            var remoteIp = context.Request.RemoteIpAddress;

            // Se estiver atrás de proxy, pegar do header
            if (remoteIp == null)
            {
                var forwardedFor = context.Request.Headers.Get("X-Forwarded-For");
                if (!string.IsNullOrEmpty(forwardedFor))
                {
                    var ips = forwardedFor.Split(',');
                    // Split always returns at least one element, so this check is always true.
                    if (ips.Length > 0)
                        return ips[0].Trim();
                }

                var realIp = context.Request.Headers.Get("X-Real-IP");
                if (!string.IsNullOrEmpty(realIp))
                    return realIp;
            }

            return remoteIp ?? "unknown";
        }

        /// <summary>
        /// Only paths whose first segment is "api", in any case, yield values; any other path
        /// yields (null, null). For example, /api/Vendas gives ("Vendas", null).
        /// </summary>
        private (string controller, string action) ExtractControllerAction(string path)
        {
            // Tentar extrair controller e action da URL
            // Exemplos:
            // /api/Vendas/obterVendaNFCe → controller: Vendas, action: obterVendaNFCe
            // /Vendas/obterVendaNFCe → controller: Vendas, action: obterVendaNFCe
            // /Vendas/obterVendaNFCe/{formato} → controller: Vendas, action: obterVendaNFCe

            if (string.IsNullOrEmpty(path))
                return (null, null);

            var parts = path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

            if (parts.Length >= 2 && parts[0].ToLower() == "api")
            {
                // Formato: /api/Controller/action/... → parts[1] = controller, parts[2] = action
                var controllerName = parts.Length > 1 ? parts[1] : null;
                var actionName = parts.Length > 2 ? parts[2] : null;
                return (controllerName, actionName);
            }

            return (null, null);
        }
    }

    /// <summary>
    /// Extensão para registrar o middleware no OWIN
    /// </summary>
    public static class RequestLoggingMiddlewareExtensions
    {
        public static IAppBuilder UseRequestLogging(this IAppBuilder app)
        {
            // The middleware instance is constructed through its constructor that receives the
            // next component.
            return app.Use<RequestLoggingMiddleware>();
        }
    }
}
