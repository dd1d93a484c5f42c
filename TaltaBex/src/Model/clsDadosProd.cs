/*
 * Public fields holding one item's tax rate, base and amount values plus freight, with no
 * behaviour.
 */
namespace TaltaBex.Model
{
    public class clsDadosProd
    {

        public string sCST;
        public double bc_icms;
        public double pICMS;
        public double vICMS;
        public double vFCP;
        public double pFCP;
        public double vFrete;

    }
}
