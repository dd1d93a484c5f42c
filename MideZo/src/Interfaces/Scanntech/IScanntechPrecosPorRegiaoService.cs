/*
 * Asynchronous contract that runs regional price processing, driven by a ScanntechConfig.
 */
using MideZo.Model.Scanntech;
using System.Threading.Tasks;

namespace MideZo.Interfaces.Scanntech
{
    public interface IScanntechPrecosPorRegiaoService
    {
        Task ProcessarScanntechPrecosPorRegiaoAsync(ScanntechConfig scanntechConfig);
    }
}
