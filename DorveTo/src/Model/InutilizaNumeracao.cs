/*
 * Public-field data holders. ListadeInut creates its list in the constructor, so Lista starts
 * empty rather than null, and each InfoInutNFCe holds a Num_NFCe_Ini to Num_NFCe_Fim range with
 * text fields, TipoPath included.
 */
using System.Collections.Generic;

namespace DorveTo.Model
{
    public class ListadeInut
    {
        public List<InfoInutNFCe> Lista;

        public ListadeInut()
        {
            Lista = new List<InfoInutNFCe>();
        }
    }
    public class InfoInutNFCe
    {
        public string Ano;
        public string Serie;
        public int Filial;
        public long Num_NFCe_Ini;
        public long Num_NFCe_Fim;
        public string Data_Inut;
        public string nProtocolo;
        public string TipoPath;
    }
}
