// Stand-in for the maker's COM server LinearIntegraEcommerce.clsIntegVip (the e-commerce XML
// integration), which is not in the repo. A plain stand-in that lets the monitor's VipCommerce and
// e-commerce jobs run: it keeps the database it was set up with and the last export asked for.
using System.Runtime.InteropServices;

namespace LinearIntegraEcommerce
{
    [ProgId("LinearIntegraEcommerce.clsIntegVip")]
    public class clsIntegVip
    {
        public string Servidor { get; private set; }
        public string Banco { get; private set; }
        public string Porta { get; private set; }
        public string UltimaOperacao { get; private set; }

        public void setup(object servidor, object banco, object porta)
        {
            Servidor = servidor?.ToString();
            Banco = banco?.ToString();
            Porta = porta?.ToString();
        }

        public void Exporta_ClassifMercadologica() => UltimaOperacao = nameof(Exporta_ClassifMercadologica);
        public void Exporta_ClientesParcial() => UltimaOperacao = nameof(Exporta_ClientesParcial);
        public void Exporta_Clientes() => UltimaOperacao = nameof(Exporta_Clientes);
        public void Exporta_ProdParcial() => UltimaOperacao = nameof(Exporta_ProdParcial);
        public void Exporta_ProdTotal() => UltimaOperacao = nameof(Exporta_ProdTotal);
        public void Exporta_RegrasPreco() => UltimaOperacao = nameof(Exporta_RegrasPreco);
        public void Exporta_RetornoVendaLinearMonitor() => UltimaOperacao = nameof(Exporta_RetornoVendaLinearMonitor);
        public void Importa_VendaDAVMideZo() => UltimaOperacao = nameof(Importa_VendaDAVMideZo);
    }
}
