/*
 * Plain data holder with no logic: the file's Name and FullName plus NFC-e values (ChaveNFCe,
 * filial, caixa, serie, number, lNRV, layout version, iTPAmb), with sDataEmis kept as text.
 */
namespace DorveTo.Model
{
    public class DadosArquivo
    {
        public string Name { get; set; }
        public string FullName { get; set; }
        public string ChaveNFCe { get; set; }
        public int iTipoEmiss { get; set; }
        public int iFilial { get; set; }
        public int iCaixa { get; set; }
        public int iSerie { get; set; }
        public long lNumNFCe { get; set; }
        public long lNRV { get; set; }
        public string sVersaoLayout { get; set; }
        public int iTPAmb { get; set; }
        public string sDataEmis { get; set; }
    }
}
