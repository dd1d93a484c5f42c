/*
 * Carries one collector import record. Store, date, register and RV number are marked required for
 * validation, and the optional total value and collector code default to zero.
 */
using System.ComponentModel.DataAnnotations;
using EvneNex.DB;

namespace EvneNex.DTO.Processamentos.ProcessamentoRegistros
{
    public class DadosImportacaoColetorDto
    {
        [Required]
        public int Loja { get; set; } = 0;

        [Required]
        public System.DateTime Data { get; set; }

        [Required]
        public int Caixa { get; set; } = 0;

        [Required]
        public long RV { get; set; } = 0;

        public decimal ValorTotal { get; set; } = 0.0M;

        public long codColetor { get; set; } = 0;
    }
}
