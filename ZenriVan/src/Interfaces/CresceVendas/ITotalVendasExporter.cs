using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface ITotalVendasExporter
    {
        Task<bool> ProcessarExportacaoAutomatica(int filial);
        Task<Dictionary<DateTime, bool>> ExportarIntervaloManual(DateTime inicio, DateTime fim, int filial);
        Task<bool> ProcessarExportacaoManualDia(DateTime data, int filial);
    }
}
