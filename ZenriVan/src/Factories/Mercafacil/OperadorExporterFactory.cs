/*
 * Static-only factory returning the Mercafacil operators exporter for a branch; the private
 * constructor blocks instances.
 */
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Services.Mercafacil;
using System;

namespace ZenriVan.Factories.Mercafacil
{
    public class OperadorExporterFactory
    {
        private OperadorExporterFactory()
        {
        }

        public static IOperadorExporter CriarOperadorExporter(Version versao, int filial)
        {
            // Only the exact texts "2.0" and "2.2" are supported; anything else throws
            // NotImplementedException.
            switch (versao.ToString())
            {
                case "2.2":
                case "2.0":
                    {
                        return new MercaFacilCargasOperadoresService(filial);
                    }

                default:
                    {
                        throw new NotImplementedException();
                    }
            }
        }
    }
}
