/*
 * Holds one point-of-sale receipt in the form posted to the sales endpoint: identifiers, item
 * counts, money totals, item lines and payment rows. GerarVenda fills it.
 */
using System.Collections.Generic;

namespace MideZo.Model.SGWeb.AppPromocao
{
    public class VendaPDV
    {
        public string cnpjEmpresa { get; set; }
        public string cpfCliente { get; set; }
        public string dataVenda { get; set; }
        public string horaVenda { get; set; }
        public long numeroCupom { get; set; }
        public int numeroCaixa { get; set; }
        public int operador { get; set; }
        public int quantidadeItens { get; set; }
        public int quantidadeItensComDesconto { get; set; }
        public int quantidadeItensComDescontoExclusivo { get; set; }
        public decimal totalBruto { get; set; }
        public decimal totalDesconto { get; set; }
        public decimal totalDescontoExclusivo { get; set; }
        public decimal totalDescontoNaoExclusivo { get; set; }
        /// <summary>
        /// Set by GerarVenda to the part of totalDesconto not covered by the exclusive and
        /// non-exclusive totals.
        /// </summary>
        public decimal totalOutrosDescontos { get; set; }
        public decimal totalAcrescimos { get; set; }
        /// <summary>
        /// Set by GerarVenda to totalBruto minus totalDesconto plus totalAcrescimos.
        /// </summary>
        public decimal totalLiquido { get; set; }
        public List<ProdutoVenda> produtos { get; set; }
        public List<Finalizadoras> finalizadoras { get; set; }

        /// <summary>
        /// Both lists start empty, so item and payment rows can be added without null checks.
        /// </summary>
        public VendaPDV()
        {
            produtos = new List<ProdutoVenda>();
            finalizadoras = new List<Finalizadoras>();
        }
    }
}
