using System;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ConsomeWSHost
{
    /// <summary>
    /// Runs one public method of ConsomeWS.clsGeralNFCe, as a program that uses the COM class does.
    /// Usage: ConsomeWSHost Metodo [arg ...]
    ///   e.g. ConsomeWSHost TabelaInutilizacao 2024-03-01 1 true
    ///        ConsomeWSHost InutilizarSaltos "1|2|1|10|15" "1|3|1|7|7"
    /// The value of a ref argument is printed after the call.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static int Main(string[] args)
        {
            // The caller loads the COM server (on Windows, registration does this).
            Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConsomeWS.dll"));
            object nfce = Microsoft.VisualBasic.Interaction.CreateObject("ConsomeWS.clsGeralNFCe");
            Type tipo = nfce.GetType();

            if (args.Length == 0)
            {
                Console.WriteLine("Métodos: " + string.Join(", ", tipo.GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly).Select(m => m.Name).Distinct()));
                return 1;
            }

            // An object parameter takes all the arguments left (InutilizarSaltos: one "loja|caixa|serie|ini|fim" each).
            MethodInfo metodo = tipo.GetMethods().First(m => m.Name == args[0] && (m.GetParameters().Length >= args.Length - 1 || m.GetParameters().Any(p => p.ParameterType == typeof(object)))
                                                             && m.GetParameters().Skip(args.Length - 1).All(p => p.IsOptional || p.ParameterType.IsByRef));
            ParameterInfo[] parametros = metodo.GetParameters();
            object[] valores = new object[parametros.Length];
            for (int i = 0; i < parametros.Length; i++)
            {
                Type t = parametros[i].ParameterType.IsByRef ? parametros[i].ParameterType.GetElementType() : parametros[i].ParameterType;
                if (i + 1 >= args.Length)
                    valores[i] = parametros[i].IsOptional ? parametros[i].DefaultValue : (t.IsValueType ? Activator.CreateInstance(t) : null);
                else if (t == typeof(object))
                    valores[i] = args.Skip(i + 1).ToArray(); // InutilizarSaltos: the list of "loja|caixa|serie|ini|fim"
                else
                    valores[i] = Convert.ChangeType(args[i + 1], t);
            }

            object retorno = metodo.Invoke(nfce, valores);
            if (metodo.ReturnType != typeof(void))
                Console.WriteLine(metodo.Name + " = " + retorno);
            for (int i = 0; i < parametros.Length; i++)
                if (parametros[i].ParameterType.IsByRef)
                    Console.WriteLine(parametros[i].Name + " = " + valores[i]);
            return 0;
        }
    }
}
