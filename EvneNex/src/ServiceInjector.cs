using SimpleInjector;
using System;

namespace EvneNex
{
    /// <summary>
    /// Implementação QUE ENGLOBA/ REESCREVE a funcionalidade da interface simpleinjector (SimpleInjector.Container.Service).
    /// 
    /// Fonte do link: https://stackoverflow.com/questions/34927169/how-do-you-do-constructor-injection-when-using-simpleinjector
    /// 
    /// Eu dev não irei desenvolver mais nada relacao as dependencias da interface simpleinjector, toda meu desenvolvimento
    /// irá obedecer a regra injetar todos os serviços nesta concentração/ interface Container deste arquivo Container.cs
    /// </summary>
    public class ServiceInjector
    {
        private static Container _service;
        public static Container Service 
        {
            get
            {
                return _service;
            }
            private set
            {
                _service = value;
            }
        }

        /// <summary>
        /// Builds the container only on the first call; later calls return at once.
        /// </summary>
        public static void InstanciaServicos()
        {
            if (Service != null)
            {
                return;
            }

            // Service is set before registering because RegistrarDependenciasEvneNex registers
            // through ServiceInjector.Service.
            Service = new Container();
            Gerenciador.RegistrarDependenciasEvneNex();
            // Verify runs after every registration. It builds each one, throws if any cannot be
            // created, and locks the container against further registration.
            Service.Verify();
        }

        public static object RecuperaServico(Type servico)
        {
            InstanciaServicos();
            return Service.GetInstance(servico);
        }

        public static TServico RecuperaServico<TServico>() where TServico : class
        {
            InstanciaServicos();
            return Service.GetInstance<TServico>();
        }
    }
}
