/*
 * Recomputes the ABC curve classification for each company with stock movement. A copy of all
 * products is made once. For each company, a company copy and a curve work table are filled with
 * per-product sales totals over a configured number of past days. The totals are then classified
 * and written back, and the company tables are deleted before the next company.
 */
#region using directives

using System;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
   public sealed class ClassificacaoAbc : BaseFechamento
   {
      #region Override methods

      public override string Descricao() { return "Classificação da curva ABC"; }

      public override int Id() { return 42; }

      public override bool Processar()
      {
         try
         {
            string tabelaProdutosTodos = MideZo.Model.ProdutoCurvaABC.CriarCopiaEs1P();

            foreach (var emp in MideZo.Model.Empresa.TodasComMovimentoEstoque())
            {
               string tabelaProdutosEmpresa = MideZo.Model.ProdutoCurvaABC.CriarCopiaEs1(emp.Codigo);

               // recupera a quantidade de período cadastrado n° devem ser negativos
               int parametroPeriodo = LinearMonitorCommons.Helper.RecuperarParametro<int>("PROD_CLASS_ABC_PRAZO") * -1;

               var produtoCurva = new MideZo.Model.ProdutoCurvaABC(true);

               // processamento dos itens vendidos
               if (LinearMonitorCommons.Helper.RecuperarParametro<string>("PD_VENDA_EFETIVA", emp.Codigo) == "SIM")
               {
                  // Orders are counted only when this company's PD_VENDA_EFETIVA is exactly SIM.
                  // Their range ends at the current time, while the two sources below end at
                  // midnight today.
                  new MideZo.Model.PedidoVenda(produtoCurva.NomeTabela).TodosTotalizadosPorProduto(emp.Codigo, DateTime.Now.Date.AddDays(parametroPeriodo), DateTime.Now, tabelaProdutosEmpresa, tabelaProdutosTodos);
               }

               // This flag is read without a company code, so a single setting governs
               // point-of-sale sales for every company.
               if (LinearMonitorCommons.Helper.RecuperarParametro<string>("PDV_VENDA_EFETIVA") == "SIM")
               {
                  new MideZo.Model.Venda(produtoCurva.NomeTabela).TodasTotalizadasPorProduto(emp.Codigo, DateTime.Now.Date.AddDays(parametroPeriodo), DateTime.Now.Date, tabelaProdutosEmpresa, tabelaProdutosTodos);
               }

               // Outgoing invoices are always totaled, and all three sources write into the same
               // curve table named by produtoCurva.
               new MideZo.Model.NotaFiscalSaida(produtoCurva.NomeTabela).TodasTotalizadasPorProduto(emp.Codigo, DateTime.Now.Date.AddDays(parametroPeriodo), DateTime.Now.Date, tabelaProdutosEmpresa, tabelaProdutosTodos);

               var produtosCurva = produtoCurva.TodosTotalizados();

               // Participation, class, subclass and merchandise-group steps run in this order on
               // the same list before Atualizar writes the results.
               MideZo.Model.ProdutoCurvaABC.ProcessarParticipacao(produtosCurva);
               MideZo.Model.ProdutoCurvaABC.Classificar(produtosCurva);
               MideZo.Model.ProdutoCurvaABC.ClassificarSubClasse(produtosCurva);
               MideZo.Model.ProdutoCurvaABC.ClassificarPorGrupoMercadologico(produtosCurva);
               MideZo.Model.ProdutoCurvaABC.Atualizar(produtosCurva);

               Util.ExcluirCopiaTabela(tabelaProdutosEmpresa);
               Util.ExcluirCopiaTabela(produtoCurva.NomeTabela);
            }

            // The shared all-products copy is used by every company, so it is deleted only after
            // the loop ends.
            Util.ExcluirCopiaTabela(tabelaProdutosTodos);

            return true;
         }
         catch (Exception) { throw; }
      }
      #endregion
   }
}
