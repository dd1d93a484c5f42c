/*
 * Plain property bag with no logic: a Cm11_Num and Cm11_Empresa key pair, a Cm11_Parc number, a
 * date and a decimal value.
 */
using System;

namespace MideZo.Models.Comercial
{
    public class MDadosFinanceiro
    {
        public long Cm11_Num { get; set; }
        public int Cm11_Empresa { get; set; }
        public int Cm11_Parc { get; set; }
        public DateTime Cm11_Venc { get; set; }
        public decimal Cm11_Parc_Valor { get; set; }
    }
}
