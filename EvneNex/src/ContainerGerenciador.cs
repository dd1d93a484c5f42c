using SimpleInjector;
using System;

namespace EvneNex
{
    /// <summary>
    /// Implementação SEM alterar a implementação da interface simpleinjector (SimpleInjector.Container.Service).
    /// 
    /// Fonte do link: https://stackoverflow.com/questions/34927169/how-do-you-do-constructor-injection-when-using-simpleinjector
    /// 
    /// Eu dev não irei desenvolver mais nada relacao as dependencias da interface simpleinjector, toda meu desenvolvimento
    /// irá obedecer a regra injetar todos os serviços nesta concentração/ interface Container deste arquivo Container.cs
    /// </summary>
    public static class ContainerGerenciador
    {
        public static Container ServiceContainer { get; private set; }

        /// <summary>
        /// Each call disposes the previous container and starts an empty one, so registrations must
        /// be repeated on the returned container.
        /// </summary>
        public static Container NovoContainer()
        {
            ServiceContainer?.Dispose();
            ServiceContainer = new Container();

            return ServiceContainer;
        }

        public static object RecuperaServico(Type servico)
        {
            // ServiceContainer stays null until NovoContainer runs, so resolving before that
            // throws NullReferenceException.
            return ServiceContainer.GetInstance(servico);
        }

        public static TServico RecuperaServico<TServico>() where TServico : class
        {
            return ServiceContainer.GetInstance<TServico>();
        }
    }
}
