// Stand-in for Microsoft.Owin (Katana): the application builder that chains OWIN middlewares.
// Written from the callers in DorveTo (Use<T>, middlewares built with their next component).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Owin;

namespace Microsoft.Owin.Builder
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    public class AppBuilder : IAppBuilder
    {
        private readonly List<Func<AppFunc, AppFunc>> _componentes = new List<Func<AppFunc, AppFunc>>();

        public AppBuilder() : this(new Dictionary<string, object>(StringComparer.Ordinal)) { }

        private AppBuilder(IDictionary<string, object> properties)
        {
            Properties = properties;
        }

        public IDictionary<string, object> Properties { get; }

        public IAppBuilder Use(object middleware, params object[] args)
        {
            if (middleware == null)
                throw new ArgumentNullException(nameof(middleware));

            switch (middleware)
            {
                case Func<AppFunc, AppFunc> fabrica:
                    _componentes.Add(fabrica);
                    break;
                case Type tipo:
                    _componentes.Add(next => CriarComponente(tipo, next, args));
                    break;
                default:
                    throw new NotSupportedException("Middleware não suportado: " + middleware.GetType().FullName);
            }
            return this;
        }

        private static AppFunc CriarComponente(Type tipo, AppFunc next, object[] args)
        {
            var parametros = new object[] { next }.Concat(args ?? new object[0]).ToArray();
            var instancia = Activator.CreateInstance(tipo, parametros);
            var invoke = tipo.GetMethod("Invoke", new[] { typeof(IDictionary<string, object>) })
                ?? throw new MissingMethodException(tipo.FullName, "Invoke");
            return env => (Task)invoke.Invoke(instancia, new object[] { env });
        }

        public object Build(Type returnType)
        {
            // The end of the pipeline answers 404, like a server with nothing more to run.
            AppFunc app = env =>
            {
                env["owin.ResponseStatusCode"] = 404;
                return Task.FromResult(0);
            };
            for (int i = _componentes.Count - 1; i >= 0; i--)
                app = _componentes[i](app);
            return app;
        }

        public IAppBuilder New()
        {
            return new AppBuilder(Properties);
        }
    }
}

namespace Owin
{
    public static class AppBuilderUseExtensions
    {
        public static IAppBuilder Use<T>(this IAppBuilder app, params object[] args)
        {
            return app.Use(typeof(T), args);
        }
    }
}
