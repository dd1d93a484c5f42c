/*
 * Static-only factory building the exporter for pending Mercafacil coupons of a branch, passing
 * through the mapper and coupon repository.
 */
using AutoMapper;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.Mercafacil;
using ZenriVan.Services.Mercafacil;
using System;

namespace ZenriVan.Factories.Mercafacil
{
    public class CuponsPendentesExporterFactory
    {
        private CuponsPendentesExporterFactory()
        {
        }

        public static ICuponsPendentesExporter CriarCuponsPendentesExporter(Version versao, int filial, IMapper mapper, ICupomRepository cupomRepository)
        {
            // "2.0" and "2.2" share one implementation; the switch compares the full
            // Version.ToString() text, and every other value throws NotImplementedException.
            switch (versao.ToString())
            {
                case "2.2":
                case "2.0":
                    {
                        return new MercaFacilCargasCuponsPendentesService(filial, mapper, cupomRepository);
                    }

                default:
                    {
                        throw new NotImplementedException();
                    }
            }
        }
    }
}
