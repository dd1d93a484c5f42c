// Stand-in for Microsoft.Owin.StaticFiles (Katana): serves files of a folder (by default the
// current directory) for GET and HEAD, with the content type taken from the file's extension.
// Written from the callers in DorveTo (Startup.ConfigurarViews).
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Microsoft.Owin;
using Microsoft.Owin.StaticFiles;
using Microsoft.Owin.StaticFiles.ContentTypes;

namespace Microsoft.Owin.StaticFiles.ContentTypes
{
    public interface IContentTypeProvider
    {
        bool TryGetContentType(string subpath, out string contentType);
    }

    public class FileExtensionContentTypeProvider : IContentTypeProvider
    {
        public FileExtensionContentTypeProvider()
        {
            Mappings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
            {
                { ".htm", "text/html" }, { ".html", "text/html" }, { ".css", "text/css" },
                { ".js", "application/javascript" }, { ".txt", "text/plain" }, { ".xml", "text/xml" },
                { ".png", "image/png" }, { ".jpg", "image/jpeg" }, { ".jpeg", "image/jpeg" },
                { ".gif", "image/gif" }, { ".svg", "image/svg+xml" }, { ".ico", "image/x-icon" },
                { ".pdf", "application/pdf" }, { ".zip", "application/x-zip-compressed" },
                { ".woff", "application/font-woff" }, { ".ttf", "application/octet-stream" },
            };
        }

        public IDictionary<string, string> Mappings { get; private set; }

        public bool TryGetContentType(string subpath, out string contentType)
        {
            var extensao = Path.GetExtension(subpath ?? "");
            return Mappings.TryGetValue(extensao ?? "", out contentType);
        }
    }
}

namespace Microsoft.Owin.StaticFiles
{
    public class DefaultFilesOptions
    {
        public IList<string> DefaultFileNames { get; set; } = new List<string> { "default.htm", "default.html", "index.htm", "index.html" };
    }

    public class StaticFileOptions
    {
        public IContentTypeProvider ContentTypeProvider { get; set; } = new FileExtensionContentTypeProvider();
        public bool ServeUnknownFileTypes { get; set; }
        public string DefaultContentType { get; set; }
    }

    public class FileServerOptions
    {
        public string RequestPath { get; set; } = "";
        /// <summary>Folder served; the current directory when not given.</summary>
        public string Root { get; set; }
        public bool EnableDefaultFiles { get; set; } = true;
        public DefaultFilesOptions DefaultFilesOptions { get; private set; } = new DefaultFilesOptions();
        public StaticFileOptions StaticFileOptions { get; private set; } = new StaticFileOptions();
    }

    internal class FileServerMiddleware
    {
        private readonly Func<IDictionary<string, object>, Task> _next;
        private readonly FileServerOptions _options;

        public FileServerMiddleware(Func<IDictionary<string, object>, Task> next, FileServerOptions options)
        {
            _next = next;
            _options = options;
        }

        public async Task Invoke(IDictionary<string, object> environment)
        {
            var context = new OwinContext(environment);
            var request = context.Request;
            var caminho = request.Path.ToString();
            var prefixo = (_options.RequestPath ?? "").TrimEnd('/');
            if ((request.Method != "GET" && request.Method != "HEAD")
                || !caminho.StartsWith(prefixo + "/", StringComparison.OrdinalIgnoreCase))
            {
                await _next(environment);
                return;
            }

            var raiz = Path.GetFullPath(string.IsNullOrEmpty(_options.Root) ? Directory.GetCurrentDirectory() : _options.Root);
            var relativo = Uri.UnescapeDataString(caminho.Substring(prefixo.Length).TrimStart('/'));
            var arquivo = Path.GetFullPath(Path.Combine(raiz, relativo));
            if (Directory.Exists(arquivo) && _options.EnableDefaultFiles)
            {
                foreach (var nome in _options.DefaultFilesOptions.DefaultFileNames)
                {
                    if (File.Exists(Path.Combine(arquivo, nome)))
                    {
                        arquivo = Path.Combine(arquivo, nome);
                        break;
                    }
                }
            }

            string contentType = null;
            var dentroDaRaiz = arquivo.StartsWith(raiz.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar, StringComparison.Ordinal);
            if (!dentroDaRaiz || !File.Exists(arquivo)
                || (!_options.StaticFileOptions.ContentTypeProvider.TryGetContentType(arquivo, out contentType)
                    && !(_options.StaticFileOptions.ServeUnknownFileTypes && (contentType = _options.StaticFileOptions.DefaultContentType) != null)))
            {
                await _next(environment);
                return;
            }

            context.Response.StatusCode = 200;
            context.Response.ContentType = contentType;
            if (request.Method == "GET")
            {
                using (var origem = File.OpenRead(arquivo))
                    await origem.CopyToAsync(context.Response.Body);
            }
        }
    }
}

namespace Owin
{
    public static class FileServerExtensions
    {
        public static IAppBuilder UseFileServer(this IAppBuilder app, FileServerOptions options)
        {
            return app.Use(typeof(FileServerMiddleware), options);
        }
    }
}
