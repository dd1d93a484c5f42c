/*
 * Static-only factory building the Mercafacil coupons exporter for a branch, handing it the mapper
 * and coupon repository it receives.
 */
using AutoMapper;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Services.Mercafacil;
using System;

namespace ZenriVan.Factories.Mercafacil
{
    public class CuponsExporterFactory
    {
        private CuponsExporterFactory()
        {
        }

        public static ICuponsExporter CriarCuponsExporter(Version versao, int filial, IMapper mapper, ICupomRepository cupomRepository)
        {
            // Versions 2.0 and 2.2 get the same service; any other version text, including one
            // with a build number, throws NotImplementedException.
            switch (versao.ToString())
            {
                case "2.2":
                case "2.0":
                    {
                        return new MercaFacilCargasCuponsService(filial, mapper, cupomRepository);
                    }

                default:
                    {
                        throw new NotImplementedException();
                    }
            }
        }
    }
}
