/*
 * Declares private enums nested in the form, each giving one grid's columns consecutive integer
 * values from zero, so casting a member to int yields a fixed position.
 */
using System.Windows.Forms;

namespace LinearMonitorUI
{
   public partial class MonitorMonitoramento : Form
   {
      #region Colunas Grid - Pedidos

      private enum ColGrid
      {
         Codigo = 0,
         Descricao = 1
      }

      #endregion

      #region Colunas Grid - Eventos RealTime

      /// <summary>
      /// The values are explicit, so reordering these lines keeps each number, while editing a
      /// number changes the position every use of that member refers to.
      /// </summary>
      private enum ColGridEventos
      {
         Filial = 0,
         Data = 1,
         NumeroCaixa = 2,
         Tipo = 3
      }

      #endregion

      #region Colunas Grid - Fechamento Diario Erro

      private enum ColGridFechamentoDiarioErro
      {
         /// <summary>
         /// Selecionar holds position 0 here, as in ColGridProdutoErro and ColGridVendaErro, so in
         /// these three enums the data columns start at 1.
         /// </summary>
         Selecionar = 0,
         DataVenda = 1,
         Caixa = 2,
         Empresa = 3,
         QtdeVendasTransmitidas = 4,
         QtdeVendasPendentes = 5,
         QtdeVendasErros = 6
      }

      #endregion

      #region Colunas Grid - Monitoramento

      private enum ColGridMonitoramento
      {
         Codigo = 0,
         Descricao = 1,
         Data = 2,
         Hora = 3,
         Habilitado = 4,
         EmExecucao = 5,
         PossuiErro = 6,
         DescricaoErro = 7,
         /// <summary>
         /// Copiar has the highest value, 8, giving nine members numbered 0 through 8.
         /// </summary>
         Copiar = 8
      }

      #endregion

      #region Colunas Grid - Erro Produto

      private enum ColGridProdutoErro
      {
         Selecionar = 0,
         Codigo = 1,
         Descricao = 2,
         Empresa = 3,
         Tipo = 4,
         Operacao = 5,
         DataErro = 6,
         CodigoErro = 7,
         Message = 8
      }

      #endregion

      #region Colunas Grid - Produto Integração

      private enum ColGridProdutoIntegracao
      {
         Codigo = 0,
         Descricao = 1,
         Empresa = 2
      }

      #endregion

      #region Colunas Grid - Erro Vendas

      private enum ColGridVendaErro
      {
         Selecionar = 0,
         Cupom = 1,
         DataVenda = 2,
         Caixa = 3,
         Empresa = 4,
         Cancelamento = 5,
         MessageErro = 6
      }

      #endregion
   }
}
