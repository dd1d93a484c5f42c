using System;
using EvneNex.DB;
using EvneNex.Model;

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    internal sealed class ModuleInitializerAttribute : Attribute { }
}

namespace Linear.Tests
{
    /// <summary>
    /// The store's server as the tests find it: its own store is registered (the monitor, its
    /// screens and the API take "the" CNPJ from the company with the lowest code and keep it for
    /// the whole process, so the companies the tests add never take its place), and the monitor
    /// service has run its migrations, whose scripts add the columns the API and the panel read.
    /// </summary>
    internal static class LojaDoServidor
    {
        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Cadastra()
        {
            try
            {
                if (!DBHelper.CarregaConfiguracoes())
                    return;
                BaseModel.ExecutaQuery("insert ignore into empresa (emp_codigo, emp_razao, emp_fantasia, emp_cgc, emp_uf) values ('1', 'LOJA DO SERVIDOR', 'LOJA 1', '11000000000191', 'SP')");
                global::MideZo.Migration.Executar();
            }
            catch (Exception)
            {
                // Without a database the tests that need one report it themselves.
            }
        }
    }
}
