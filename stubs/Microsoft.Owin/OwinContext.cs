// Stand-in for Microsoft.Owin (Katana): typed views of the OWIN environment dictionary
// (context, request, response, headers, path and query string). Written from the callers in
// DorveTo's middlewares.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Microsoft.Owin
{
    public interface IOwinContext
    {
        IOwinRequest Request { get; }
        IOwinResponse Response { get; }
        IDictionary<string, object> Environment { get; }
    }

    public interface IHeaderDictionary
    {
        string this[string key] { get; set; }
        string Get(string key);
        void Set(string key, string value);
    }

    public interface IOwinRequest
    {
        IDictionary<string, object> Environment { get; }
        string Method { get; }
        string Scheme { get; }
        PathString PathBase { get; }
        PathString Path { get; }
        QueryString QueryString { get; }
        IHeaderDictionary Headers { get; }
        string ContentType { get; }
        Stream Body { get; set; }
        string RemoteIpAddress { get; }
    }

    public interface IOwinResponse
    {
        IDictionary<string, object> Environment { get; }
        int StatusCode { get; set; }
        string ContentType { get; set; }
        IHeaderDictionary Headers { get; }
        Stream Body { get; set; }
    }

    public class OwinContext : IOwinContext
    {
        public OwinContext(IDictionary<string, object> environment)
        {
            Environment = environment ?? throw new ArgumentNullException(nameof(environment));
            Request = new OwinRequest(environment);
            Response = new OwinResponse(environment);
        }

        public IDictionary<string, object> Environment { get; }
        public IOwinRequest Request { get; }
        public IOwinResponse Response { get; }
    }

    internal static class Env
    {
        public static T Get<T>(IDictionary<string, object> env, string key)
        {
            return env.TryGetValue(key, out object valor) && valor is T t ? t : default(T);
        }

        public static IHeaderDictionary Headers(IDictionary<string, object> env, string key)
        {
            var dic = Get<IDictionary<string, string[]>>(env, key);
            if (dic == null)
            {
                dic = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
                env[key] = dic;
            }
            return new HeaderDictionary(dic);
        }
    }

    public class OwinRequest : IOwinRequest
    {
        public OwinRequest(IDictionary<string, object> environment)
        {
            Environment = environment;
        }

        public IDictionary<string, object> Environment { get; }
        public string Method => Env.Get<string>(Environment, "owin.RequestMethod");
        public string Scheme => Env.Get<string>(Environment, "owin.RequestScheme");
        public PathString PathBase => new PathString(Env.Get<string>(Environment, "owin.RequestPathBase"));
        public PathString Path => new PathString(Env.Get<string>(Environment, "owin.RequestPath"));
        public QueryString QueryString => new QueryString(Env.Get<string>(Environment, "owin.RequestQueryString"));
        public IHeaderDictionary Headers => Env.Headers(Environment, "owin.RequestHeaders");
        public string ContentType => Headers.Get("Content-Type");
        public string RemoteIpAddress => Env.Get<string>(Environment, "server.RemoteIpAddress");

        public Stream Body
        {
            get => Env.Get<Stream>(Environment, "owin.RequestBody");
            set => Environment["owin.RequestBody"] = value;
        }
    }

    public class OwinResponse : IOwinResponse
    {
        public OwinResponse(IDictionary<string, object> environment)
        {
            Environment = environment;
        }

        public IDictionary<string, object> Environment { get; }
        public IHeaderDictionary Headers => Env.Headers(Environment, "owin.ResponseHeaders");

        public int StatusCode
        {
            get => Environment.TryGetValue("owin.ResponseStatusCode", out object valor) && valor is int i ? i : 200;
            set => Environment["owin.ResponseStatusCode"] = value;
        }

        public string ContentType
        {
            get => Headers.Get("Content-Type");
            set => Headers.Set("Content-Type", value);
        }

        public Stream Body
        {
            get => Env.Get<Stream>(Environment, "owin.ResponseBody");
            set => Environment["owin.ResponseBody"] = value;
        }
    }

    public struct PathString
    {
        private readonly string _valor;

        public PathString(string valor)
        {
            _valor = valor;
        }

        public string Value => _valor;
        public bool HasValue => !string.IsNullOrEmpty(_valor);
        public override string ToString() => _valor ?? string.Empty;
    }

    public struct QueryString
    {
        private readonly string _valor;

        public QueryString(string valor)
        {
            _valor = valor;
        }

        public string Value => _valor;
        public bool HasValue => !string.IsNullOrEmpty(_valor);
        /// <summary>With its leading '?', or empty when there is no query.</summary>
        public override string ToString() => HasValue ? "?" + _valor : string.Empty;
    }

    public class HeaderDictionary : IHeaderDictionary
    {
        private readonly IDictionary<string, string[]> _origem;

        public HeaderDictionary(IDictionary<string, string[]> origem)
        {
            _origem = origem;
        }

        public string this[string key]
        {
            get => Get(key);
            set => Set(key, value);
        }

        public string Get(string key)
        {
            var valor = _origem.FirstOrDefault(h => string.Equals(h.Key, key, StringComparison.OrdinalIgnoreCase)).Value;
            return valor == null ? null : string.Join(",", valor);
        }

        public void Set(string key, string value)
        {
            var existente = _origem.Keys.FirstOrDefault(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));
            if (existente != null)
                _origem.Remove(existente);
            if (value != null)
                _origem[key] = new[] { value };
        }
    }
}
