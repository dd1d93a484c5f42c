/*
 * Declares the SmartTEF table-name lookup and the persisting of a concluded or cancelled
 * TransacaoSmartTEF, each returning a bool.
 */
using ZenriVan.Models.SmartTEF;

namespace ZenriVan.Interfaces.SmartTEF
{
    public interface ISmartTefRepository
    {
        string TabelaVendaSmartTEF();

        bool ConcluirTransacao(TransacaoSmartTEF transacao);

        bool CancelarTransacao(TransacaoSmartTEF transacao);
    }
}
