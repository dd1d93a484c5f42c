/*
 * Static-only factory returning the Mercafacil cancellations exporter for a branch; the private
 * constructor blocks instances.
 */
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Services.Mercafacil;
using System;

namespace ZenriVan.Factories.Mercafacil
{
    public class CancelamentosExporterFactory
    {
        private CancelamentosExporterFactory()
        {
        }

        public static ICancelamentosExporter CriarCancelamentosExporter(Version versao, int filial)
        {
            // Matches on the version text, so Version(2,2) gives "2.2" and matches, but
            // Version(2,2,0) gives "2.2.0" and throws NotImplementedException.
            switch (versao.ToString())
            {
                case "2.2":
                case "2.0":
                    {
                        return new MercaFacilCargasCancelamentosService(filial);
                    }

                default:
                    {
                        throw new NotImplementedException();
                    }
            }
        }
    }
}
