// Stand-in for SimpleInjector.Integration.WebApi (served only as 3.2.2, built for SimpleInjector 3,
// which fails to load against 5.5.1): the two members DorveTo's Startup calls, registering the
// Web API controllers in a SimpleInjector 5 container and letting Web API resolve through it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dependencies;
using SimpleInjector.Diagnostics;
using SimpleInjector.Lifestyles;

namespace SimpleInjector
{
    public static class SimpleInjectorWebApiExtensions
    {
        /// <summary>Registers, as transient, every controller type Web API finds with the configuration's resolvers.</summary>
        public static void RegisterWebApiControllers(this Container container, HttpConfiguration configuration)
        {
            var assemblies = configuration.Services.GetAssembliesResolver();
            var tipos = configuration.Services.GetHttpControllerTypeResolver().GetControllerTypes(assemblies);
            foreach (var tipo in tipos.Where(t => !t.IsAbstract && !t.IsGenericTypeDefinition).Distinct())
            {
                var registro = Lifestyle.Transient.CreateRegistration(tipo, container);
                // Web API disposes the controllers it creates.
                registro.SuppressDiagnosticWarning(DiagnosticType.DisposableTransientComponent, "Web API disposes controllers");
                container.AddRegistration(tipo, registro);
            }
        }
    }
}

namespace SimpleInjector.Integration.WebApi
{
    public sealed class SimpleInjectorWebApiDependencyResolver : IDependencyResolver
    {
        private readonly Container _container;
        private readonly Scope _scope;

        public SimpleInjectorWebApiDependencyResolver(Container container) : this(container, null) { }

        private SimpleInjectorWebApiDependencyResolver(Container container, Scope scope)
        {
            _container = container ?? throw new ArgumentNullException(nameof(container));
            _scope = scope;
        }

        public IDependencyScope BeginScope()
        {
            return new SimpleInjectorWebApiDependencyResolver(_container, AsyncScopedLifestyle.BeginScope(_container));
        }

        /// <summary>Null for a type the container cannot give, so Web API falls back to its own services.</summary>
        public object GetService(Type serviceType)
        {
            return ((IServiceProvider)_container).GetService(serviceType);
        }

        public IEnumerable<object> GetServices(Type serviceType)
        {
            var colecao = typeof(IEnumerable<>).MakeGenericType(serviceType);
            var servicos = ((IServiceProvider)_container).GetService(colecao) as IEnumerable<object>;
            return servicos ?? Enumerable.Empty<object>();
        }

        public void Dispose()
        {
            _scope?.Dispose();
        }
    }
}
