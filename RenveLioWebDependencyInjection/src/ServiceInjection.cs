using System;

namespace RenveLio.Web.DependencyInjection
{
    /// <summary>
    /// One registration holds the lookup key, the concrete type to build, the cached singleton
    /// instance and the lifetime.
    /// </summary>
    public class ServiceInjection
    {
        public ServiceInjection() { }

        /// <summary>
        /// implementacao is matched during lookups; service is the type actually constructed.
        /// </summary>
        public ServiceInjection(Type implementacao, Type service, ServiceCollectionLifetime lifetime)
        {
            Implementacao = implementacao;
            Service = service;
            Lifetime = lifetime;
        }

        //Instancia da implementacao
        public Type Implementacao { get; set; }

        //Instancia referente a implementação
        public Type Service { get; set; }

        //Instancia da implementação
        public object Instance { get; set; }

        //Define o tipo de carregamento da injeção
        public ServiceCollectionLifetime Lifetime { get; set; }
    }
}
