/*
 * Contract for handlers that process one sale's data, returning success.
 */
namespace TaltaBex.Interfaces
{
    public interface IProcessamento
    {
        bool Processar(Model.DadosVenda dados);
    }
}
