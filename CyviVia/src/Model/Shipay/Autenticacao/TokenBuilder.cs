/*
 * Holds the branch number and register code that TokenShipayAuth uses to look up, store and
 * request its tokens.
 */
namespace CyviVia.Model.Shipay.Autenticacao
{

    public class TokenBuilder
    {
        public TokenBuilder(string caixa, int filial)
        {
            this.Filial = filial;
            this.Caixa = caixa;
        }
        public int Filial { get; set; }
        public string Caixa { get; set; }
    }
}
