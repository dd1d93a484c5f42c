/*
 * Recomputes the applied margin and the suggested price of active products for each company with
 * stock movement. Active es1 rows are copied to a work table and read in code-ordered blocks. Each
 * item is recalculated through the object returned by InstanciaLinearUtil and saved against es1.
 * The copy is deleted in finally, whether the run completes or throws.
 */
#region using directives

using MideZo.Model;
using LinearMonitorCommons;
using System;
using EvneNex;
using EvneNex.Interface;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class CalculaMargemAplicada : BaseFechamento
    {
        #region Atributos
        private readonly IDBHelperController _dBHelperController;
        #endregion

        #region Construtores
        public CalculaMargemAplicada()
        {
            // The helper controller is resolved once here, and Processar reuses it to create the
            // calculation object.
            _dBHelperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }
        #endregion

        #region Override methods

        public override string Descricao() => "Processamento para calculo de margem aplicada";

        public override int Id() => 39;

        /// <summary>
        /// Returning false opts this step out of parallel execution.
        /// </summary>
        public override bool ExecutaEmParalelo() { return false; }

        public override bool Processar()
        {
            string tabelaTemp = string.Empty;
            try
            {
                // cria uma tabela para evitar lock
                tabelaTemp = Util.CriarCopiaTabela("es1", "es1_cod, es1_empresa, es1_ativo, es1_prcusto, es1_prvarejo, es1_prcompra, es1_ultmargem, es1_prsugestao", "es1_ativo = 1", "es1_cod, es1_empresa");

                dynamic melroLio = _dBHelperController.InstanciaLinearUtil();
                var prod = new Produto(tabelaTemp);

                foreach (Empresa emp in Empresa.TodasComMovimentoEstoque())
                {
                    // recupera o primeiro e o ultimo produto ativo
                    long posicao = prod.PrimeiroCodigoAtivo(emp.Codigo);
                    long produtoFinal = prod.UltimoCodigoAtivo(emp.Codigo);

                    // Percorre todos os produtos em blocos com o cursor
                    while (posicao <= produtoFinal)
                    {
                        // altera os itens da lista
                        foreach (var item in prod.Ativos(ref posicao, emp.Codigo, Produto.TipoLista.CalculoMargemAplicada))
                        {
                            // melroLio is dynamic, so these calls and their argument lists are
                            // bound only at run time, and a wrong name or argument count fails
                            // then rather than at compile time.
                            item.MargemLucroAplicada = melroLio.Calc_MargemAplicada(item.Codigo, item.PrecoVenda, item.Empresa, item.PrecoCompra, 1, true, false, item.PrecoCusto);
                            item.PrecoSugestao = melroLio.Calc_Sugestao(item.PrecoCusto, item.Codigo, item.Empresa, 9999, 9999, false, item.PrecoCompra);
                            // Items are loaded from the copy named by tabelaTemp, and switching
                            // the name to es1 points Gravar at the real table.
                            item.NomeTabela = "es1";
                            item.Gravar();
                        }

                        // Ativos takes posicao by ref and may move it. This increment steps one
                        // past the position it left, so the next block starts after that point.
                        posicao++;
                    }
                }

                melroLio = null;

                return true;
            }
            catch (Exception) { throw; }
            finally
            {
                Util.ExcluirCopiaTabela(tabelaTemp);
            }
        }
        #endregion
    }
}
