/*
 * Carries a cStat number with xMotivo and strErros text.
 */
namespace EvneNex.Model
{
    public class DadosRej
    {
        public int cStat { get; set; }
        public string xMotivo { get; set; }
        public string strErros { get; set; }
    }
}
