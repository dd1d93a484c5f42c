/*
 * Contract for recording an authorised CF-e: on top of Processar from IProcessamento, it writes
 * the CFeProc into the CFe log and its tribute and PIS tables.
 */
using Raiz = LinearEstruturaXML.Model.SatFiscal.BaseCFe;

namespace TaltaBex.Interfaces.SAT
{
    public interface IProcessamentoAutorizacaoCFe : IProcessamento
    {
        // salva em CFe
        bool GravarLogCFe(Model.DadosVenda dados, Raiz.CFeProc objnfeProc);
            
        // salva em CFeTrib
        bool GravarLogCFeTrib(Model.DadosVenda dados, Raiz.CFeProc objnfeProc);

        // salva em CFePis
        bool GravarLogCFePis(Model.DadosVenda dados, Raiz.CFeProc objnfeProc);
    }
}
