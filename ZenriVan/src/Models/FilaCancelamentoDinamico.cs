using System;
namespace ZenriVan.Models
{
    /// <summary>
    /// Classe de uma fila de lancelamentos
    /// Contem campos que servem para processamento interno
    /// </summary>
    public class FilaCancelamentoDinamico : CupomCancelamentoDinamico
    {
        /// <summary>
        /// construtor padrão
        /// </summary>
        public FilaCancelamentoDinamico()
        {
        }

        /// <summary>
        /// Construtor que já preenche os campos necessários para processamento
        /// </summary>
        /// <param name="coupon">CNPJ + [DT + DATA + CX + CAIXA + RV + CUPOM]</param>
        /// <param name="loja">Filial da tabela logvenda que será cancelado</param>
        /// <param name="dataHora">Data hora da venda que foi cancelada</param>
        public FilaCancelamentoDinamico(string coupon, int loja, DateTime dataHora)
        {
            // Coupon and DataHora are inherited from CupomCancelamentoDinamico. Whether they are
            // serialized depends on that base class, since nothing here marks them.
            this.Coupon = coupon;
            this.Loja = loja;
            this.DataHora = dataHora;
        }

        /// <summary>
        /// Código da filial do cupom cancelado
        /// </summary>
        public int Loja { get; set; }
    }
}
