/*
 * Same wrapper pattern: ListadeChaves starts with an empty list, and each InfoChavesNFCe pairs
 * _Pend and _Cont key and number fields with filial, caixa, serie, NRV, date texts and
 * TabelaWSLinear.
 */
using System.Collections.Generic;

namespace DorveTo.Model
{
    public class ListadeChaves
    {
        public List<InfoChavesNFCe> Lista;

        public ListadeChaves()
        {
            Lista = new List<InfoChavesNFCe>();
        }
    }

    public class InfoChavesNFCe
    {
        public string ChaveNFe_Pend;
        public string ChaveNFe_Cont;
        public int Filial;
        public int Caixa;
        public int Serie;
        public long Num_NFCe_Pend;
        public long Num_NFCe_Cont;
        public long NRV;
        public string Data_MesAno;
        public string Data_Formatada;
        public string TabelaWSLinear;
    }
}
