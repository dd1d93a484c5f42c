/*
 * Cancellation counterpart of the authorisation contract: the same log-writing methods take a
 * CFeCanc instead of a CFeProc, with GravarLogRTC added for the RTC log.
 */
using Raiz = LinearEstruturaXML.Model.SatFiscal.BaseCFe;

namespace TaltaBex.Interfaces.SAT
{
    public interface IProcessamentoCancelamentoCFe : IProcessamento
    {
        // salva em CFe
        bool GravarLogCFe(Model.DadosVenda dados, Raiz.CFeCanc objnfeProc);
            
        // salva em CFeTrib
        bool GravarLogCFeTrib(Model.DadosVenda dados, Raiz.CFeCanc objnfeProc);

        // salva em CFePis
        bool GravarLogCFePis(Model.DadosVenda dados, Raiz.CFeCanc objnfeProc);

        bool GravarLogRTC(Model.DadosVenda dados, Raiz.CFeCanc objnfeProc);
    }
}
