using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations.Schema;
namespace ZenriVan.Models
{
    /// <summary>
    /// Classe de uma fila de lancelamentos
    /// Contem campos que servem para processamento interno
    /// </summary>
    public class FilaCancelamento : CupomCancelamento
    {
        /// <summary>
        /// Data da venda que foi cancelada
        /// </summary>
        [NotMapped]
        [JsonIgnore]
        public DateTime DataHora { get; set; }

        /// <summary>
        /// construtor padrão
        /// </summary>
        public FilaCancelamento()
        {
        }

        /// <summary>
        /// Construtor que já preenche os campos necessários para processamento
        /// </summary>
        /// <param name="coupon">CNPJ + [DT + DATA + CX + CAIXA + RV + CUPOM]</param>
        /// <param name="loja">Filial da tabela logvenda que será cancelado</param>
        /// <param name="dataHora">Data hora da venda que foi cancelada</param>
        public FilaCancelamento(string coupon, int loja, DateTime dataHora)
        {
            this.Coupon = coupon;
            this.Loja = loja;
            // DataHora is NotMapped and JsonIgnore, so it is only carried for processing and stays
            // out of both the table mapping and the serialized body. Coupon and Loja are the
            // values that travel.
            this.DataHora = dataHora;
        }

        /// <summary>
        /// Código da filial do cupom cancelado
        /// </summary>
        public int Loja { get; set; }
    }
}
