using EvneNex.DTO.Processamentos.ProcessamentoRegistros;

namespace DorveTo.Interfaces.Processamentos.ProcessamentoRegistros
{
    public interface IImportacaoColetorService
    {
        bool ProcessarImportacaoColetor(ImportacaoColetorDto dadosDto);
    }
}
