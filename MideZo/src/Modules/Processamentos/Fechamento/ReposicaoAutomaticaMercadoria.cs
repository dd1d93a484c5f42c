/*
 * Generates automatic restocking purchase orders and runs only when
 * PC_CENTRAL_DISTRIBUICAO_REP_AUTO is 1. It handles each company with stock movement that is not a
 * distribution centre. It finds products whose current stock plus quantity already pending on
 * purchase orders is below the minimum, and orders up to the maximum, rounded by package size. The
 * items go into one order per company to the supplier linked to the distribution centre.
 * ReposicaoProduto carries each product and quantity from the selection pass to the item-building
 * pass and decides the unit type.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using MideZo.Model;
using LinearMonitorCommons;
using Helper = LinearMonitorCommons.Helper;
using MonitorException = LinearMonitorCommons.MonitorException;

namespace MideZo.Modules.Processamentos.Fechamento
{
    /// <summary>
    /// Classe processamento de reposição de estoque
    /// </summary>
    public sealed class ReposicaoAutomaticaMercadoria : BaseFechamento
    {
        /// <summary>
        /// Recupera o número identificador do processamento
        /// </summary>
        /// <returns></returns>
        public override int Id()
        {
            return 37;
        }

        /// <summary>
        /// Recupera a descrição do processamento
        /// </summary>
        /// <returns></returns>
        public override string Descricao()
        {
            return "Processamento para reposição automática de estoque";
        }

        /// <summary>
        /// Processamento de Reposição Automática de Estoque
        /// </summary>
        /// <returns></returns>
        public override bool Processar()
        {
            try
            {
                if (Helper.RecuperarParametro<int>("PC_CENTRAL_DISTRIBUICAO_REP_AUTO") != 1)
                    throw new MonitorException("Parâmetro PC_CENTRAL_DISTRIBUICAO_REP_AUTO = 0", MonitorExceptionEnum.Types.Alerta);

                foreach (Empresa empresa in Empresa.TodasComMovimentoEstoque().Where(empresa => !empresa.CentralDistribuicao))
                {
                    // A new order and a new list are created per company, so items from different
                    // companies never share an order.
                    PedidoCompra pedidoCompra = new PedidoCompra();
                    List<ReposicaoProduto> repProdutos = new List<ReposicaoProduto>();

                    // This is the rounding tolerance in percent, read per company and passed to
                    // ArredondarQuantidadeEmbalagemCompra.
                    decimal percentual = Helper.RecuperarParametro<decimal>("PC_CENTRAL_DISTRIBUICAO_REP_AUTO_ARREDONDA", empresa.Codigo);

                    foreach (Produto produto in Produto.TodosParaReposicaoEstoque(empresa))
                    {
                        PedidoCompraItem pedidoCompraItem = new PedidoCompraItem(produto);
                        pedidoCompraItem.CarregarQuantidadeTotalPendente();

                        // Example: EstoqueAtual 4 plus 3 pending gives 7, which is below an
                        // EstoqueMinimo of 10. With an EstoqueMaximo of 30 the quantity to order
                        // is 30 - 7 = 23.
                        decimal totalQuantidade = pedidoCompraItem.TotalizarQuantidadePendente() + produto.EstoqueAtual;
                        if (totalQuantidade >= produto.EstoqueMinimo)
                            continue;

                        decimal quantidadeReposicao = produto.EstoqueMaximo - totalQuantidade;

                        quantidadeReposicao = ReposicaoProduto.ArredondarQuantidadeEmbalagemCompra(percentual, quantidadeReposicao, produto.QuantidadeEmbalagemCompra);

                        // Non-positive results are dropped, for example when EstoqueMaximo does
                        // not exceed the quantity already covered.
                        if (quantidadeReposicao <= 0)
                            continue;

                        ReposicaoProduto repProduto = new ReposicaoProduto { Produto = produto, Quantidade = quantidadeReposicao };
                        repProdutos.Add(repProduto);
                    }

                    if (repProdutos.Any())
                    {
                        // The header is filled only when there is something to order, and the next
                        // cm11_num is taken within this company.
                        pedidoCompra.Codigo = Util.ProximoCodigo($"cm11 where cm11_empresa = {empresa.Codigo}", "cm11_num");
                        // The supplier must be loaded before its payment condition is copied below
                        // and before the items read Fornecedor.Codigo.
                        pedidoCompra.Fornecedor.VinculadoCentralDistribuicao();
                        pedidoCompra.Empresa = empresa;
                        pedidoCompra.CondicaoPagamento = pedidoCompra.Fornecedor.CondicaoPagamento;
                        pedidoCompra.Comprador.CarregaObjeto(Helper.RecuperarParametro<long>("PC_CENTRAL_DISTRIBUICAO_REP_AUTO_COMPRADOR"));
                        pedidoCompra.Observacao = $"MideZo - Gerado por Reposição Automática em: {LinearMonitorCommons.Helper.DataSistema()}";
                        pedidoCompra.Data = LinearMonitorCommons.Helper.DataSistema();
                        pedidoCompra.DataEntrega = pedidoCompra.Data;
                        pedidoCompra.DataFaturamento = pedidoCompra.Data;
                        pedidoCompra.Cm11Controle = 1;
                    }

                    foreach (ReposicaoProduto repProduto in repProdutos)
                    {
                        // Numero is the product's 0-based position in repProdutos. PrecoVenda is a
                        // per-unit price, e.g. a price of 24 with a package of 12 gives 2.
                        PedidoCompraItem pedidoCompraItem = new PedidoCompraItem(repProduto.Produto)
                        {
                            CodigoEmpresa = repProduto.Produto.Empresa,
                            CodigoProduto = repProduto.Produto.Codigo,
                            CodigoFornecedor = pedidoCompra.Fornecedor.Codigo,
                            Numero = repProdutos.IndexOf(repProduto),
                            Quantidade = repProduto.Quantidade,
                            PrecoVenda = repProduto.Produto.PrecoVenda / repProduto.Produto.QuantidadeEmbalagemCompra,
                            Embalagem = repProduto.Produto.QuantidadeEmbalagemCompra
                        };

                        // Embalagem and PrecoVenda above were taken before this call, so they keep
                        // the original package size even when the call resets the product's
                        // package size to 1.
                        repProduto.DefinirTipoUnidadeMedida(pedidoCompraItem);
                        pedidoCompraItem.SetarPrecoCompra();

                        string codigoMedida = Produto.UnidadeMedidaDoFornecedor(repProduto.Produto.Codigo, repProduto.Produto.Empresa, pedidoCompra.Fornecedor.Codigo);

                        // An empty code means the supplier has no unit for this product. The item
                        // then uses the purchase unit for type 'c' and the sale unit for type 'v'.
                        if (codigoMedida == "")
                            pedidoCompraItem.UnidadeMedida = pedidoCompraItem.TipoUnidadeMedida == 'c' ? repProduto.Produto.UnidadeMedidaCompra : repProduto.Produto.UnidadeMedidaVenda;
                        else
                            pedidoCompraItem.UnidadeMedida = codigoMedida;

                        pedidoCompra.Itens.Add(pedidoCompraItem);
                    }

                    // Items exist only when repProdutos was non-empty, so an order is saved only
                    // after its header was filled. CalcularPmz runs after Gravar.
                    if (pedidoCompra.Itens.Any())
                    {
                        pedidoCompra.Total = pedidoCompra.TotalProdutos();
                        pedidoCompra.Gravar();
                        pedidoCompra.CalcularPmz();

                        // D6 pads the code to six digits, e.g. 42 becomes 000042, and the order
                        // code appears twice in the message.
                        string mensagem = string.Format("Num. Pedido: {0:D6}  - Fornecedor: {1}  {2:D6} - Reposição Automática de Estoque pelo MideZo.", pedidoCompra.Codigo, pedidoCompra.Fornecedor.Nome, pedidoCompra.Codigo);

                        Auditoria auditoria = new Auditoria("Pedido de Compra", "Inclusão", mensagem);
                        auditoria.Gravar();
                    }
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

    internal class ReposicaoProduto
    {
        public Produto Produto { get; set; }
        public decimal Quantidade { get; set; }
        /// <summary>
        /// Rounds to whole purchase packages. Rounding goes up when the tolerance is at least the
        /// remainder as a percentage of the package, and down otherwise. The result can be zero.
        /// </summary>
        public static decimal ArredondarQuantidadeEmbalagemCompra(decimal percentual, decimal quantidadeReposicao, decimal quantidadeEmbalagemCompra)
        {
            //Se a embalagem for 1 e a quantidade de reposição for um número inteiro, não é necessário arredondar
            if (quantidadeEmbalagemCompra == 1 && Util.NumeroInteiro(quantidadeReposicao.ToString(CultureInfo.InvariantCulture)))
                return quantidadeReposicao;

            //Se a quantidade de reposição for menor que a embalagem, não é necessário arredondar
            if (quantidadeReposicao < quantidadeEmbalagemCompra)
                return quantidadeReposicao;

            // Example with a package of 12: 23 leaves a resto of 11, which is 91.67% of the
            // package. A tolerance of 95 rounds up to 24, and a tolerance of 10 rounds down to 12.
            // A package size of 0 throws DivideByZeroException here.
            decimal resto = quantidadeReposicao % quantidadeEmbalagemCompra;

            //Se não tiver sobrando no resto da divisão, a quantidade da embalagem está adequada
            if (resto <= 0)
                return quantidadeReposicao;

            //Compara o resto em porcentagem com o percentual de tolerância
            if (percentual >= resto / quantidadeEmbalagemCompra * 100)
                quantidadeReposicao = (decimal.Truncate(quantidadeReposicao / quantidadeEmbalagemCompra) + 1) * quantidadeEmbalagemCompra;
            else
                quantidadeReposicao = decimal.Truncate(quantidadeReposicao / quantidadeEmbalagemCompra) * quantidadeEmbalagemCompra;

            return quantidadeReposicao;
        }

        /// <summary>
        /// Quantities under one purchase package are ordered in the sale unit ('v'), and the
        /// product object's package size is set to 1. Otherwise the purchase unit ('c') is used.
        /// With a package of 12, a quantity of 5 gives 'v' and 24 gives 'c'.
        /// </summary>
        public void DefinirTipoUnidadeMedida(PedidoCompraItem item)
        {
            try
            {
                if (Quantidade < Produto.QuantidadeEmbalagemCompra)
                {
                    item.TipoUnidadeMedida = 'v';
                    Produto.QuantidadeEmbalagemCompra = 1;
                }
                else
                {
                    item.TipoUnidadeMedida = 'c';
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
