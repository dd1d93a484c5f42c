/*
 * Recomputes two suggested prices, one from average cost and one from current cost, for active
 * products of each company with stock movement. It walks a copy of the active es1 rows in
 * code-ordered blocks and saves each item against es1. In finally it deletes the copy and clears
 * the calculation object.
 */
#region using directives

using MideZo.Model;
using System;
using EvneNex;
using EvneNex.Interface;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
   public sealed class CalculaPrecoSugestao : BaseFechamento
   {
      #region Atributos
      private readonly IDBHelperController _dBHelperController;
      #endregion

      #region Construtores
      public CalculaPrecoSugestao()
      {
         _dBHelperController = ServiceInjector.RecuperaServico<IDBHelperController>();
      }
      #endregion

      #region Override methods

      public override string Descricao() => "Processamento para calculo do preço sugestão";

      public override int Id() => 40;

      public override bool ExecutaEmParalelo() { return false; }

      public override bool Processar()
      {
         // This is declared outside try so the finally block can clear it whether or not the work
         // completed.
         dynamic melroLio = null;
         string tabelaTemp = string.Empty;

         try
         {
            // Cria uma tabela temporária para evitar lock
            tabelaTemp = Util.CriarCopiaTabela("es1", "es1_cod, es1_empresa, es1_ativo, es1_prcusto, es1_prcustomedio, es1_prcompra, es1_margemcom, es1_prsugestao, es1_prsugestaomedia", "es1_ativo = 1", "es1_cod, es1_empresa");

            melroLio = _dBHelperController.InstanciaLinearUtil();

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
                  foreach (var item in prod.Ativos(ref posicao, emp.Codigo, Produto.TipoLista.CalculoPrecoSugestao))
                  {
                     // The two calls differ only in their first argument. PrecoCustoMedio feeds
                     // the average suggestion and PrecoCusto feeds the plain one, with the same
                     // margin and fixed arguments.
                     item.PrecoSugestaoMedia = melroLio.Calc_Sugestao(item.PrecoCustoMedio, item.Codigo, item.Empresa, item.MargemComercializacao, 9999, 9999, item.PrecoCompra);
                     item.PrecoSugestao = melroLio.Calc_Sugestao(item.PrecoCusto, item.Codigo, item.Empresa, item.MargemComercializacao, 9999, 9999, item.PrecoCompra);
                     // The copy table name given to Produto is replaced by es1, so each item is
                     // saved to the real table.
                     item.NomeTabela = "es1";
                     item.Gravar();
                  }

                  // This moves one past the position Ativos left in posicao, so the next block
                  // starts after it.
                  posicao++;
               }
            }

            return true;
         }
         catch (Exception) { throw; }
         finally
         {
            // apaga a tabela temporaria
            Util.ExcluirCopiaTabela(tabelaTemp);

            melroLio = null;
         }
      }
      #endregion
   }
}
