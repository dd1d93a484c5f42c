/*
 * Describes a sale document by store, register, dates, numbers, access key and series, with most
 * fields marked Required and both XML bodies optional.
 */
using System;
using System.ComponentModel.DataAnnotations;
using EvneNex.Model;

namespace DorveTo.DTO
{
    public class WsSATDto
    {
        [Required]
        public TipoArquivo TipoArquivo { get; set; }
        /// <summary>
        /// Required only rejects null or empty strings, so the int, long and DateTime fields pass
        /// with default values.
        /// </summary>
        [Required]
        public int Loja { get; set; }
        [Required]
        public int Caixa { get; set; }
        [Required]
        public DateTime DataVenda { get; set; }
        [Required]
        public DateTime DataMovimentacao { get; set; }
        [Required]
        public long NumeroCFe { get; set; }
        [Required]
        public long NumeroRV { get; set; }
        [Required]
        public string ChaveAcesso { get; set; }
        [Required]
        public int Serie { get; set; }
        public string XMLEfetivo { get; set; }
        public string XMLCancelado { get; set; }

    }
}
