/*
 * Plain data holder with no persistence code. Numeric fields start at 0, Es1_Um at null,
 * Data_Transferencia at DateTime.MinValue and Data_Processamento at null.
 */
using System;
using EvneNex.DB;

namespace MideZo.Model
{
    public class TransfPerdaProduto
    {

        public int Cod_TransfProd { get; set; } = 0;
        public long CodigoInternoProduto { get; set; } = 0;
        public int Cod_Empresa { get; set; } = 0;
        public decimal Qtde { get; set; } = 0;
        public decimal Es1_PrVarejo { get; set; } = 0;
        public decimal Es1_PrCusto { get; set; } = 0;
        public decimal Es1_PrCompra { get; set; } = 0;
        public decimal Es2_Qatu { get; set; } = 0;
        public int Cg9_Cod { get; set; } = 0;
        public string Es1_Um { get; set; }
        public int Us_Cod { get; set; } = 0;
        public int Cod_Motivo { get; set; } = 0;
        public DateTime Data_Transferencia { get; set; } = DateTime.MinValue;
        public DateTime? Data_Processamento { get; set; } = null;

        public TransfPerdaProduto()
        {
        }


    }
}
