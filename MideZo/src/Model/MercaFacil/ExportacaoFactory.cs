using MideZo.Interfaces.Mercafacil;
using MideZo.Interfaces.MercaFacil;
using MideZo.Services.Mercafacil.v2_2;

namespace MideZo.Model.MercaFacil
{
    /// <summary>
    /// Chooses an implementation by integration version. Only the exact string "2.2" gets the v2_2
    /// services; any other value, null included, gets the older classes.
    /// </summary>
    internal class ExportacaoFactory
    {
        /// <summary>
        /// Criar objeto para exportação de operadores.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoOperadorService ConcreteExportacaoOperador(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoOperadorService();
            }

            return new OperadorMercaFacil();
        }

        /// <summary>
        /// Criar objeto para exportçaão de produtos.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoProdutoService ConcreteExportacaoProduto(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoProdutoService();
            }
            return new ProdutoMercaFacil();
        }

        /// <summary>
        /// Criar objeto para exportçaão de procedimentos da venda.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoVendaService ConcreteExportacaoVenda(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoVendaService();
            }
            return new VendaMercaFacil();
        }

        /// <summary>
        /// Criar objeto para exportçaão de procedimentos da venda.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoVendaLoteService ConcreteExportacaoVendaLote(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoVendaLoteService();
            }
            return new VendaMercaFacilLote();
        }

        /// <summary>
        /// Criar objeto para exportçaão de procedimentos da venda.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoVendaNaoEnviadaService ConcreteExportacaoVendaNaoEnviada(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoVendaNaoEnviadaService();
            }
            return null;
        }

        /// <summary>
        /// Criar objeto para exportçaão de procedimentos da venda.
        /// </summary>
        /// <param name="integracao"></param>
        /// <returns></returns>
        public static IExportacaoVendaCanceladaService ConcreteExportacaoVendaCancelada(Integracao integracao)
        {
            if (integracao.Versao == "2.2")
            {
                return new ExportacaoVendaCanceladaService();
            }
            return new VendaCanceladaMercaFacil();
        }
    }
}
