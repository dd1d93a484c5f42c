using ZenriVan.DatabaseLoggers;
using MideZo.Model;

namespace MideZo.Interfaces.Mercafacil
{
    // Same shape as IExportacaoVendaNaoEnviadaService: one export per kind of MercaFacil data.
    public interface IExportacaoVendaService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }

    public interface IExportacaoVendaLoteService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }

    public interface IExportacaoVendaCanceladaService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }

    public interface IExportacaoProdutoService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }

    public interface IExportacaoOperadorService
    {
        bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger);
    }
}
