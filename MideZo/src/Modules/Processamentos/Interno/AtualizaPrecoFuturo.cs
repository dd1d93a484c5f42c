/*
 * Applies pending future prices to products. For each entry from PrecoFuturo.Pendentes(), it picks
 * the target products, records one price movement through the dynamic helper from the DB
 * controller, then saves the new price and timestamps on each product, runs the recalculations
 * switched on by parameters, and writes an audit entry per product. After that it recalculates the
 * composite price, may propagate to similar products, and marks the entry as applied. The helper
 * is obtained at the start of Processar and released with FinalizaLinearUtil after the loop.
 */
using MideZo.Model;
using System;
using EvneNex.Interface;
using EvneNex;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class AtualizaPrecoFuturo : MideZo.Core.Modules.Processamentos.BaseProcessamento
    {
        readonly IDBHelperController _dBHelperController;
        public AtualizaPrecoFuturo()
        {
            // The controller is resolved once, when the job is built, and is shared by every
            // Processar call on this instance.
            _dBHelperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }

        public override string Descricao()
        {
            return "Processamento para atualização de preço futuro";
        }

        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo()
        {
            return LinearMonitorCommons.Model.GrupoProcessamento.Interno;
        }

        public override int Id()
        {
            return 38;
        }

        public override bool Liberado()
        {
            return false;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override bool Processar()
        {
            try
            {
                dynamic bd = _dBHelperController.InstanciaLinearUtil();

                // The three parameters are read once per run, before the loop. Each flag is true
                // only when the value equals "SIM" exactly, as a case-sensitive string comparison.
                bool prAtacadoAut = LinearMonitorCommons.Helper.RecuperarParametro<string>("PR_ATACADO_AUTO") == "SIM";
                bool prodAlteraSemelhante = LinearMonitorCommons.Helper.RecuperarParametro<string>("PROD_ALTERA_SEMELHANTE") == "SIM";
                bool prodAtualizaCompostos = LinearMonitorCommons.Helper.RecuperarParametro<string>("PROD_ATUALIZA_COMPOSTOS") == "SIM";

                System.Collections.Generic.List<Produto> produtos = new System.Collections.Generic.List<Produto>();

                foreach (PrecoFuturo precoFuturo in PrecoFuturo.Pendentes())
                {
                    string motivo;
                    // Both conditions are required. A semelhante code of 0 or a false
                    // AtualizarSemelhante falls through to the single-product branch.
                    if (precoFuturo.CodigoSemelhante > 0 && precoFuturo.AtualizarSemelhante)
                    {
                        produtos = Produto.LocalizarPorCodigoSemelhante(precoFuturo.CodigoSemelhante, precoFuturo.CodigoEmpresa);
                        motivo = "Atualização de Preço Futuro pelo MideZo - Semelhante";
                    }
                    else
                    {
                        produtos = new System.Collections.Generic.List<Produto>();
                        // The list holds exactly one element, which is whatever LocalizarPorCodigo
                        // returned.
                        produtos.Add(Produto.LocalizarPorCodigo(precoFuturo.CodigoProduto, precoFuturo.CodigoEmpresa));
                        motivo = "Atualização de Preço Futuro pelo MideZo";
                    }

                    // The movement is recorded once per pending entry, keyed by the entry's own
                    // product code, even when several similar products are updated below.
                    bd.MovAtuPreco(precoFuturo.CodigoProduto, motivo, 1, precoFuturo.PrecoVenda, "0", "0", true, precoFuturo.CodigoEmpresa, precoFuturo.CodigoSemelhante, false, false, true, false, "", precoFuturo.Usuario.Nome, "0");

                    foreach (Produto prod in produtos)
                    {
                        prod.PrecoVenda = precoFuturo.PrecoVenda;
                        prod.DataAlteracaoPreco = precoFuturo.DataAlteracao;
                        prod.HoraAlteracaoPreco = DateTime.Now;
                        // Both hour fields receive the same DateTime.Now value. The date fields
                        // both carry the entry's DataAlteracao.
                        prod.HoraPrecoAlterado = prod.HoraAlteracaoPreco;
                        prod.DataPrecoAlterado = prod.DataAlteracaoPreco;
                        prod.Marcado = true;
                        prod.Impresso = false;
                        prod.UltimoPrecoVenda = precoFuturo.UltimoPreco;
                        // Id is copied from Codigo before Gravar saves the product.
                        prod.Id = prod.Codigo;
                        prod.Gravar();

                        if (prAtacadoAut)
                        {
                            bd.Atu_Pr_Atacado(prod.Empresa, prod.Codigo);
                        }

                        // The cost-from-retail recalculation runs for every product, whatever the
                        // parameters say.
                        bd.Atualiza_PrCusto_sob_PrVarejo(prod.Codigo, prod.Empresa);
                        if (prodAtualizaCompostos)
                        {
                            bd.Atualiza_Custo_Composicao(prod.Codigo, prod.Empresa);
                        }

                        // The product is reloaded after Gravar, so its own stored flags are
                        // checked as well. All five flags, three on the entry and two on the
                        // product, must be true.
                        if (precoFuturo.ProdutoComposto && precoFuturo.FormaPrecoPeloProdutoComposto && precoFuturo.RegistraComposicaoPdv)
                        {
                            Produto produto = Produto.LocalizarPorCodigo(prod.Codigo, prod.Empresa);
                            if (produto.RegistraComposicaoPdv && produto.FormaPrecoPeloProdutoComposto)
                            {
                                bd.RecalculaPrPdvComposto(produto.Codigo, produto.Empresa);
                            }
                        }

                        // Every product listed in the composition of prod that has both flags set
                        // gets its PDV price recalculated.
                        foreach (Produto comp in ProdutoComposto.LocalizarPorCodigo(prod.Codigo, prod.Empresa).Produtos)
                        {
                            if (comp.RegistraComposicaoPdv && comp.FormaPrecoPeloProdutoComposto)
                            {
                                bd.RecalculaPrPdvComposto(comp.Codigo, comp.Empresa);
                            }
                        }

                        string descricao = $"Descrição: {prod.Descricao.Trim()} - Preço: {precoFuturo.PrecoVenda}";

                        Auditoria audi = new Auditoria(motivo, "Alteração", descricao);
                        audi.Gravar();
                    }

                    // This runs once per entry, after all its products, and uses the entry's code
                    // rather than each product's code.
                    bd.Atualiza_PrVenda_Composto(precoFuturo.CodigoProduto, precoFuturo.CodigoEmpresa);

                    // This needs the PROD_ALTERA_SEMELHANTE parameter in addition to the same two
                    // conditions used to choose the products.
                    if (prodAlteraSemelhante && precoFuturo.CodigoSemelhante > 0 && precoFuturo.AtualizarSemelhante)
                    {
                        bd.AtualizaSemelhante(precoFuturo.CodigoSemelhante, precoFuturo.CodigoProduto, precoFuturo.Usuario.Codigo);
                    }

                    // Marking happens last. If an exception is thrown in any earlier step, the
                    // entry is left unmarked.
                    precoFuturo.MarcarComoAlterado();
                }

                _dBHelperController.FinalizaLinearUtil();

                bd = null;
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
