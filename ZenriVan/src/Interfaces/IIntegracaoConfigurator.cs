/*
 * Declares what each integration configurator exposes: its TipoIntegracao, a numeric version, a
 * default URL and its coupon-export configurator.
 */
using ZenriVan.Configurators;
using ZenriVan.Enums;

namespace ZenriVan.Interfaces
{
    public interface IIntegracaoConfigurator
    {
        TipoIntegracao TipoIntegracao { get; }
        double Versao { get; }
        string DefaultUrl { get; }
        BaseExportacaoCupomConfigurator ExportacaoCupomConfigurator { get; }
    }
}
