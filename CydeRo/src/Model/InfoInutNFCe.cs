/*
 * Plain data holder for a numbered range from Num_NFCe_Ini to Num_NFCe_Fim, with its date and
 * protocol kept as strings.
 */
namespace CydeRo.Model
{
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
