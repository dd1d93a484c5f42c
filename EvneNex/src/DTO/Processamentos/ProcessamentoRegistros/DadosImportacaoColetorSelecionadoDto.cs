/*
 * Pairs one required collector import record with the processing type chosen for it.
 */
using System.ComponentModel.DataAnnotations;

namespace EvneNex.DTO.Processamentos.ProcessamentoRegistros
{
    public class DadosImportacaoColetorSelecionadoDto
    {
        [Required]
        public DadosImportacaoColetorDto dadosImportacaoColetor { get; set; }
        public TipoProcImpColetorEnum tipoProcImpColetor { get; set; }
    }
}
