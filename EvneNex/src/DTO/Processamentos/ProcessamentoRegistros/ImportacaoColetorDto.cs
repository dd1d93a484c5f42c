/*
 * Wraps a batch of collector import records. The list starts null, and validation requires it to
 * be set.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace EvneNex.DTO.Processamentos.ProcessamentoRegistros
{
    public class ImportacaoColetorDto
    {
        [Required]
        public List<DadosImportacaoColetorDto> dadosImportacaoColetor { get; set; } = null;
    }
}
