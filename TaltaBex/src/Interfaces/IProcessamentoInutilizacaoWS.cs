using TaltaBex.Models;
using CydeRo.Entities;

namespace TaltaBex.Interfaces
{
    /// <summary>
    /// Accepts either an InutilizacaoManual request or a CydeRoArqs record.
    /// </summary>
    public interface IProcessamentoInutilizacaoWS
    {
        bool Processar(InutilizacaoManual inutilizacao);

        bool Processar(CydeRoArqs dados);
    }
}
