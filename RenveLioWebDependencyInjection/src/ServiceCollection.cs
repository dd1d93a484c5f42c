/*
 * Holds the registrations of a small dependency container, kept as one process-wide instance in
 * ServiceInstance. Each registration is a ServiceInjection whose Implementacao is the lookup key
 * and whose Service is the concrete type to build, and the Add* methods refuse a second entry for
 * the same key. Resolve finds the entry whose key equals the requested type exactly. It returns
 * the cached singleton or a new transient object, built through a public constructor whose
 * parameters are resolved recursively. Dispose and DisposeSingletonService empty the registrations
 * so StartServiceAsSingleton can start a new container.
 */
using RenveLio.Exceptions;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace RenveLio.Web.DependencyInjection
{
    /// <summary>
    /// Contract exposed through ServiceInstance; every registration and resolve method accepts
    /// reference types only.
    /// </summary>
    public interface IServiceCollection : IDisposable
    {
        bool IsDisposed { get; set; }

        void AddSingleton<T>(T instance = null) where T : class;
        void AddSingleton<TBase, TService>() where TBase : class where TService : class;

        void AddTransient<T>() where T : class;
        void AddTransient<TBase, TService>() where TBase : class where TService : class;

        void Clear();

        T Resolve<T>() where T : class;
    }

    public class ServiceCollection : IServiceCollection, ICollection<ServiceInjection>
    {
        /// <summary>
        /// Searched in insertion order, and the first entry whose key matches wins.
        /// </summary>
        private readonly ICollection<ServiceInjection> _services = new List<ServiceInjection>();
        /// <summary>
        /// Guards lazy creation of singleton instances in GetOrCreateSingleton.
        /// </summary>
        private readonly object _singletonLock = new object();

        /// <summary>
        /// Private, so instances come only from StartServiceAsSingleton.
        /// </summary>
        private ServiceCollection()
        {
        }

        /// <summary>
        /// Null until StartServiceAsSingleton runs, and null again after DisposeSingletonService;
        /// BaseInjectorController and DependencyResolver read it directly.
        /// </summary>
        public static IServiceCollection ServiceInstance { get; private set; }

        public int Count { get => _services.Count(); }

        public bool IsReadOnly => false;

        /// <summary>
        /// Inicia o ServiceCollection como singleton
        /// </summary>
        /// <returns></returns>
        /// <exception cref="LinearDIException"></exception>
        internal static IServiceCollection StartServiceAsSingleton()
        {
            // The container is replaced only when none exists or the current one is disposed. A
            // live container makes this throw, so configuration can run once per container
            // lifetime.
            if (ServiceInstance == null || ServiceInstance.IsDisposed)
                ServiceInstance = new ServiceCollection();
            else
                throw LinearDIException.ADD_INJECAO_EXISTENTE(typeof(ServiceCollection));

            return ServiceInstance;
        }

        /// <summary>
        /// Deleta a injeção de dependência como singleton
        /// </summary>
        public static void DisposeSingletonService()
        {
            // Disposing clears the registrations, and nulling the field lets
            // StartServiceAsSingleton create a fresh container.
            if (ServiceInstance != null)
            {
                ServiceInstance.Dispose();
                ServiceInstance = null;
            }
        }

        //Indica se a injeção já foi desalocada
        public bool IsDisposed { get; set; }

        /// <summary>
        /// Adiciona o service Como singleton
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="instance">Instância diretamente para o objeto</param>
        /// <exception cref="LinearDIException"></exception>
        public void AddSingleton<T>(T instance = null) where T : class
        {
            // With its default flag, BuscarTypeInjectionObject only reports whether the key is
            // registered and builds nothing. A non-null instance is returned by every later
            // Resolve; with null, the first Resolve builds one.
            if (BuscarTypeInjectionObject(typeof(T)) is null)
            {
                Add(new ServiceInjection(typeof(T), typeof(T), ServiceCollectionLifetime.Singleton) { Instance = instance });
            }
            else
                throw LinearDIException.ADD_INJECAO_EXISTENTE(typeof(T).Name);
        }

        // <summary>
        /// Adiciona o service Como singleton passando a referencia da implementação e do service
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <exception cref="LinearDIException"></exception>
        public void AddSingleton<TBase, TService>() where TBase : class where TService : class
        {
            if (BuscarTypeInjectionObject(typeof(TBase)) is null)
            {
                // Checked at registration because Resolve casts the built object to the key type.
                // For example, registering (IRepo, SqlRepo) where SqlRepo does not implement IRepo
                // throws here.
                if (typeof(TBase).IsAssignableFrom(typeof(TService)))
                {
                    Add(new ServiceInjection(typeof(TBase), typeof(TService), ServiceCollectionLifetime.Singleton));
                }
                else
                {
                    throw LinearDIException.BASE_NAO_EQUIVALE_SERVICE(typeof(TBase), typeof(TService));
                }
            }
            else
                throw LinearDIException.ADD_INJECAO_EXISTENTE(typeof(TService).Name);
        }

        /// <summary>
        /// Adiciona o service Como Transient 
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <exception cref="LinearDIException"></exception>
        public void AddTransient<T>() where T : class
        {
            if (BuscarTypeInjectionObject(typeof(T)) is null)
            {
                Add(new ServiceInjection(typeof(T), typeof(T), ServiceCollectionLifetime.Transient));
            }
            else
                throw LinearDIException.ADD_INJECAO_EXISTENTE(typeof(T).Name);
        }

        // <summary>
        /// Adiciona o service Como Transient passando a referencia da implementação e do service
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <exception cref="LinearDIException"></exception>
        public void AddTransient<TBase, TService>() where TBase : class where TService : class
        {
            // Same checks as the two-type AddSingleton; only the stored lifetime differs.
            if (BuscarTypeInjectionObject(typeof(TBase)) is null)
            {
                if (typeof(TBase).IsAssignableFrom(typeof(TService)))
                {
                    Add(new ServiceInjection(typeof(TBase), typeof(TService), ServiceCollectionLifetime.Transient));
                }
                else
                {
                    throw LinearDIException.BASE_NAO_EQUIVALE_SERVICE(typeof(TBase), typeof(TService));
                }
            }
            else
                throw LinearDIException.ADD_INJECAO_EXISTENTE(typeof(TService).Name);
        }

        public T Resolve<T>() where T : class
        {
            // Passing false makes the lookup build or fetch an instance instead of returning the
            // registered type. Matching is by exact key, so a pair registered as (IRepo, SqlRepo)
            // resolves only as IRepo, never as SqlRepo.
            var injection = BuscarTypeInjectionObject(typeof(T), false);
            if (injection is null)
            {
                throw LinearDIException.INJECAO_NAO_ENCOTRADA(typeof(T), typeof(T).Name);
            }
            return (T)injection;
        }

        /// <summary>
        /// The flag picks one of two roles: true returns the entry's Service type as an existence
        /// check, and false returns an instance. Null means there is no entry, or the lifetime
        /// value is outside the enum cases.
        /// </summary>
        private object BuscarTypeInjectionObject(Type type, bool RetornarTipoENaoInstanciar = true)
        {
            object objeto = null;
            bool Ok()
            {
                var itens = _services.Where(x => x.Implementacao == type);
                if (itens.Any())
                {
                    // Only the first match is used; a later entry with the same key, possible
                    // through Add, is never reached.
                    var service = itens.First();
                    if (RetornarTipoENaoInstanciar)
                    {
                        objeto = service.Service;
                    }
                    else
                    {
                        switch (service.Lifetime)
                        {
                            case ServiceCollectionLifetime.Singleton:
                                objeto = GetOrCreateSingleton(service);
                                break;
                            case ServiceCollectionLifetime.Transient:
                                objeto = GetOrCreateTransient(service);
                                break;
                            default:
                                return false;
                        }
                    }

                    return true;
                }

                return false;
            }

            if (Ok())
            {
                return objeto;
            }
            return null;
        }

        private object GetOrCreateSingleton(ServiceInjection service)
        {
            // The lock makes concurrent first resolves share one built instance. It is held while
            // constructor dependencies resolve, and because Monitor locks are reentrant, a
            // singleton that depends on another singleton on the same thread does not deadlock.
            lock (_singletonLock)
            {
                if (service.Instance is null)
                {
                    service.Instance = CriarInstancia(service.Service);
                }
                return service.Instance;
            }
        }

        private object GetOrCreateTransient(ServiceInjection service)
        {
            return CriarInstancia(service.Service);
        }

        private object CriarInstancia(Type type)
        {
            // GetConstructors returns public instance constructors only. With none,
            // Activator.CreateInstance(type) needs a public parameterless constructor and
            // otherwise throws MissingMethodException.
            var construtores = type.GetConstructors();
            if (construtores.Length > 0)
            {
                var parametros = InjetarConstrutoresParametros(construtores);
                // An empty array means a parameterless constructor was chosen; otherwise Activator
                // picks the constructor that matches the resolved argument types.
                if (parametros.Length > 0)
                    return Activator.CreateInstance(type, parametros);
                return Activator.CreateInstance(type);
            }
            else
            {
                return Activator.CreateInstance(type);
            }
        }

        /// <summary>
        /// Tries constructors in the order reflection returns them and takes the first one that is
        /// parameterless or whose every parameter type is registered. Example: with constructors
        /// (IA a, IB b) and (IA a) and only IA registered, the first fails on IB, the second
        /// succeeds, and the result holds one resolved IA.
        /// </summary>
        private object[] InjetarConstrutoresParametros(ConstructorInfo[] construtores)
        {
            var lista = new List<object>();
            bool Possivel = true;
            var exceptions = new List<LinearDIException>();
            foreach (var constructorInfo in construtores)
            {
                // Reset for each constructor, so on total failure the AggregateException lists
                // only the last constructor's missing parameters.
                exceptions.Clear();
                lista.Clear();
                Possivel = true;
                var parameterInfo = constructorInfo.GetParameters();
                if (parameterInfo.Length > 0)
                    foreach (var parInfo in parameterInfo)
                    {
                        var type = parInfo.ParameterType;
                        // Dependencies are built even for a constructor that is later rejected, so
                        // a transient may be created and dropped, or a singleton cached.
                        if (BuscarTypeInjectionObject(type) is not null)
                        {
                            var item = BuscarTypeInjectionObject(type, false);
                            lista.Add(item);
                        }
                        else
                        {
                            Possivel = false;
                            exceptions.Add(LinearDIException.INJECAO_NAO_ENCOTRADA(type.Name, parInfo.Name));
                        }
                    }
                else
                {
                    // A parameterless constructor ends the search at once with an empty array.
                    return lista.ToArray();
                }
                if (Possivel)
                {
                    break;
                }
            }
            // Possivel is still false here only when every constructor had an unregistered
            // parameter.
            if (!Possivel)
            {
                throw new AggregateException(exceptions);
            }

            return lista.ToArray();
        }

        public void Clear()
        {
            // Removes registrations only; the singleton instances they held are not disposed.
            _services.Clear();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// A second call returns at once. Setting IsDisposed lets StartServiceAsSingleton replace
        /// this container.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (IsDisposed) return;

            if (disposing)
            {
                Clear();
            }

            IsDisposed = true;
        }

        /// <summary>
        /// Appends without the duplicate and compatibility checks that the Add* methods perform.
        /// </summary>
        public void Add(ServiceInjection item)
        {
            _services.Add(item);
        }

        public bool Contains(ServiceInjection item) => _services.Contains(item);

        public void CopyTo(ServiceInjection[] array, int arrayIndex)
        {
            _services.CopyTo(array, arrayIndex);
        }

        public bool Remove(ServiceInjection item) => _services.Remove(item);

        public IEnumerator<ServiceInjection> GetEnumerator() => _services.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => _services.GetEnumerator();
    }
}
