using ProcNFe_400 = ObleNix.Model.NFe.v400.ProcNFe_400;
using ObleNix.Model.NFe.v400;

namespace TaltaBex.Interfaces
{
    /// <summary>
    /// Implementations return false to reject input. CancelamentoCFe lets exceptions propagate.
    /// </summary>
    public interface IProcessamento
    {
        bool Processar(Model.DadosVenda dados);
    }
}
