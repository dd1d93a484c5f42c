/*
 * Starts the shared container and hands it to a configurator by calling the configurator type's
 * public ConfigureServices method, found by name, with a new ServiceInstance. The method lookup
 * runs first, so a missing method throws before any container starts. Calling this again before
 * disposal throws.
 */
using RenveLio.Exceptions;
using System;
using System.Web;

namespace RenveLio.Web.DependencyInjection
{
    public class ServicesConfiguration : IServicesConfiguration
    {
        public static void UseConfiguration<T>() where T : new()
        {
            var objeto = (T)Activator.CreateInstance(typeof(T));
            InvocarConfiguration<T>(objeto);
        }

        public static void UseConfiguration<T>(T instance) where T : new()
        {
            InvocarConfiguration<T>(instance);
        }

        private static object InvocarConfiguration<T>(T instance)
        {
            var method = typeof(T).GetMethod("ConfigureServices");
            if (method == null) throw LinearDIException.METODO_CONFIGURACAO_NAO_ENCONTRADO("ConfigureServices", typeof(T).FullName);
            return method.Invoke(instance, new object[] { ServiceCollection.StartServiceAsSingleton() });
        }
    }
}
