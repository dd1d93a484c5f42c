// Stand-in for the maker's COM server LinearUtil.clsUtil (the ERP's price and stock calculator),
// which is not in the repo. A plain stand-in that lets the monitor's closing and price jobs run:
// margins and suggested prices are worked out from the values passed in, the turnover is zero, and
// the calls that would rewrite prices in the ERP only note that they were asked for.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace LinearUtil
{
    [ProgId("LinearUtil.clsUtil")]
    public class clsUtil
    {
        public object ConexaoExterna { get; private set; }
        public List<string> Operacoes { get; } = new List<string>();

        public void AbrirConexaoExterna(object global) => ConexaoExterna = global;

        /// <summary>Margin over cost, in percent, of the sale price (0 without a cost).</summary>
        public decimal Calc_MargemAplicada(object codigo, object precoVenda, object empresa, object precoCompra,
            object tipo, object arredondar, object considerarImpostos, object precoCusto)
        {
            decimal venda = Convert.ToDecimal(precoVenda), custo = Convert.ToDecimal(precoCusto);
            return custo > 0 ? Math.Round((venda / custo - 1) * 100, 2) : 0;
        }

        /// <summary>Cost raised by the margin (9999 means no margin given: the cost itself).</summary>
        public decimal Calc_Sugestao(object precoCusto, object codigo, object empresa, object margem,
            object margemAuxiliar, object opcao, object precoCompra)
        {
            decimal custo = Convert.ToDecimal(precoCusto), m = Convert.ToDecimal(margem);
            return m == 9999 ? custo : Math.Round(custo * (1 + m / 100), 2);
        }

        public decimal Giro_Diario_Produto(object codigo, object empresa, object dias) => 0;

        public void MovAtuPreco(params object[] valores) => Operacoes.Add(nameof(MovAtuPreco));
        public void Atu_Pr_Atacado(object empresa, object codigo) => Operacoes.Add(nameof(Atu_Pr_Atacado));
        public void Atualiza_PrCusto_sob_PrVarejo(object codigo, object empresa) => Operacoes.Add(nameof(Atualiza_PrCusto_sob_PrVarejo));
        public void Atualiza_Custo_Composicao(object codigo, object empresa) => Operacoes.Add(nameof(Atualiza_Custo_Composicao));
        public void RecalculaPrPdvComposto(object codigo, object empresa) => Operacoes.Add(nameof(RecalculaPrPdvComposto));
        public void Atualiza_PrVenda_Composto(object codigo, object empresa) => Operacoes.Add(nameof(Atualiza_PrVenda_Composto));
        public void AtualizaSemelhante(object semelhante, object codigo, object usuario) => Operacoes.Add(nameof(AtualizaSemelhante));
        public void CalcularPmzPedido(object pedido, object empresa) => Operacoes.Add(nameof(CalcularPmzPedido));
    }
}
