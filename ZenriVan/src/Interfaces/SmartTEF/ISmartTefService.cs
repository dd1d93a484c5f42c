/*
 * Declares concluding and cancelling a TransacaoSmartTEF at service level, each returning a bool.
 */
using ZenriVan.Models.SmartTEF;

namespace ZenriVan.Interfaces.SmartTEF
{
    public interface ISmartTefService
    {
        bool ConcluirTranscao(TransacaoSmartTEF transacao);

        bool CancelarTranscao(TransacaoSmartTEF transacao);
    }
}
