/*
 * Dated quantity record for one Es1_Cod and Es1_Empresa: Es2_Qatu, Es2_Qent and Es2_Qsai, plus
 * Es2_QatuNGL and Es2_QatuGL. The class enforces no relation between these values.
 */
using System;

namespace MideZo.Models.Geral
{
    public class MProdutoES2
    {
        public long Es1_Cod { get; set; }
        public int Es1_Empresa { get; set; }
        public DateTime Es2_Data { get; set; }
        public decimal Es2_Qatu { get; set; }
        public decimal Es2_Qent { get; set; }
        public decimal Es2_Qsai { get; set; }
        public decimal Es2_QatuNGL { get; set; }
        public decimal Es2_QatuGL { get; set; }
    }
}
