/*
 * Injects dependencies into Web API controllers when they are constructed. Each member declared by
 * the derived controller receives the result of Resolve<T> for its declared type, called by
 * reflection on ServiceCollection.ServiceInstance, which must already be started. Members marked
 * NotDependency are skipped, and a member type with no registration makes construction throw.
 */
using System;
using System.Reflection;
using System.Web.Http;

namespace RenveLio.Web.DependencyInjection
{
    public class BaseInjectorController : ApiController
    {
        private readonly IServiceCollection _services;

        public BaseInjectorController()
        {
            _services = ServiceCollection.ServiceInstance;

            // GetType returns the derived controller, and DeclaredOnly excludes inherited members.
            // The derived class's field initializers have already run and are overwritten here,
            // while its constructor body runs afterwards and sees the injected values.
            var type = base.GetType();
            this.InjectProperties(type);
            this.InjectFields(type);
        }

        private void InjectProperties(Type type)
        {
            // Only non-public instance properties are injected.
            var propriedades = type.GetProperties(BindingFlags.DeclaredOnly | BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (var propriedade in propriedades)
            {
                if (propriedade.CanWrite)
                {
                    if (propriedade.GetCustomAttribute<NotDependencyAttribute>() is null)
                    {
                        propriedade.SetValue(this, ResolverComReflection(propriedade.PropertyType));
                    }
                }
            }
        }

        private void InjectFields(Type type)
        {
            var campos = type.GetFields(BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (var campo in campos)
            {
                // Public, protected and internal fields qualify; private fields do not.
                if (!campo.IsPrivate)
                {
                    if (campo.GetCustomAttribute<NotDependencyAttribute>() is null)
                    {
                        campo.SetValue(this, ResolverComReflection(campo.FieldType));
                    }
                }
            }
        }

        private object ResolverComReflection(Type type)
        {
            var methodInfo = typeof(ServiceCollection).GetMethod(nameof(ServiceCollection.Resolve));
            var nMethod = methodInfo.MakeGenericMethod(type);
            return nMethod.Invoke(_services, null);
        }
    }
}
