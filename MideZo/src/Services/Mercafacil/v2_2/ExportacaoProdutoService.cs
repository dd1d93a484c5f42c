/*
 * Runs the product export for the integration's branch and blocks until it ends. The exporter is
 * chosen by integration version; the method returns true on success and otherwise throws.
 */
using ZenriVan.DatabaseLoggers;
using ZenriVan.Factories.Mercafacil;
using ZenriVan.Interfaces.Mercafacil;
using MideZo.Interfaces.Mercafacil;
using MideZo.Model;
using System;

namespace MideZo.Services.Mercafacil.v2_2
{
    internal class ExportacaoProdutoService : IExportacaoProdutoService
    {
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            try
            {
                ProdutoExporterFactory
                    .CriarProdutoExporter(integracao.GetVersao(), integracao.Filial)
                    .Exportar(realTimeLogger)
                    .GetAwaiter().GetResult();
                return true;
            }
            catch(Exception ex)
            {
                // Unwraps one level only: the inner exception is rethrown when there is one,
                // otherwise the caught exception itself.
                throw (ex.InnerException ?? ex);
            }
            
           
        }
    }
}
