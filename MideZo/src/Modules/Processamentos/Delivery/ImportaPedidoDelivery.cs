/*
 * Defines two scheduled jobs that pull delivery orders every five minutes, plus App, which holds
 * the byte codes that select an integration. Each job passes its App code to
 * IntegracaoDelivery.Habilitado, then loads LinearIntegraDelivery.dll from the application base
 * directory. It creates the Communication class from its own namespace (iPao or SuperOn) by
 * reflection and invokes its parameterless UpdateOrders method. The two classes differ only in Id,
 * description, App code and type name. A disabled integration raises MonitorException instead of
 * returning false.
 */
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Reflection;

namespace MideZo.Modules.Processamentos.Delivery
{
    /// <summary>
    /// Holds only constants. Being abstract with a protected constructor, it cannot be instantiated
    /// directly, and it only supplies the codes passed to IntegracaoDelivery.Habilitado.
    /// </summary>
    public abstract class App
    {
        public const byte IPAO = 0;
        public const byte SUPERON = 1;

        protected App()
        {
        }
    }

    //IPao
    public sealed class ImportaPedidoIPao 
        : 
        BaseProcessamento
    {
        public override int Id()
        {
            return 31;
        }

        public override string Descricao()
        {
            return "Integração Delivery IPão";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Delivery;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            // Intervalo is 300 seconds and IntervaloErro is 120 seconds, both counted in seconds
            // as set by Periodicidade.Segundos.
            Intervalo = 60 * 5;
            IntervaloErro = 60 * 2;
            PrevisaoExecucao = DateTime.Now.AddMinutes(5);
        }

        public override bool Processar()
        {
            try
            {
                if (IntegracaoDelivery.Habilitado(App.IPAO))
                {
                    // BaseDirectory is used as a prefix with no separator added, so the DLL must
                    // sit directly inside the application base directory.
                    var assemblyDll = Assembly.LoadFrom(string.Format("{0}LinearIntegraDelivery.dll", AppDomain.CurrentDomain.BaseDirectory));
                    // Passing true makes GetType throw when the type is absent, so a wrong name
                    // fails here rather than as a null later.
                    Type type = assemblyDll.GetType("LinearIntegraDelivery.iPao.Communication", true);
                    object scConexao = Activator.CreateInstance(type);
                    // GetMethod by name alone throws AmbiguousMatchException if UpdateOrders is
                    // overloaded. The empty argument array matches a parameterless method.
                    // Exceptions raised inside UpdateOrders arrive wrapped in
                    // TargetInvocationException.
                    type.GetMethod("UpdateOrders").Invoke(scConexao, new object[] { });
                    return true;
                }
                else
                {
                    throw new MonitorException("Integração Delivery IPão não configurada/habilitada.");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

    //SuperOn
    public sealed class ImportaPedidoSuperOn
        : 
        BaseProcessamento
    {
        public override int Id()
        {
            return 32;
        }

        public override string Descricao()
        {
            return "Integração Delivery SuperOn";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Delivery;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = false;
            Intervalo = 60 * 5;
            IntervaloErro = 60 * 2;
            PrevisaoExecucao = DateTime.Now.AddMinutes(5);
        }

        public override bool Processar()
        {
            try
            {
                if (IntegracaoDelivery.Habilitado(App.SUPERON))
                {
                    var assemblyDll = Assembly.LoadFrom(string.Format("{0}LinearIntegraDelivery.dll", AppDomain.CurrentDomain.BaseDirectory));
                    // Same steps as the IPAO job, differing only in the namespace of the
                    // Communication type.
                    Type type = assemblyDll.GetType("LinearIntegraDelivery.SuperOn.Communication", true);
                    object scConexao = Activator.CreateInstance(type);
                    type.GetMethod("UpdateOrders").Invoke(scConexao, new object[] { });
                    return true;
                }
                else
                {
                    throw new MonitorException("Integração Delivery SuperOn não configurada/habilitada.");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
