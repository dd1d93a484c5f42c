/*
 * Recomputes each active product's daily turnover and then the stock levels derived from it.
 * Processar reads GIRO_PRODUTO and makes a temporary copy of es1 to read from. For every company
 * with stock movement, it asks the COM helper from IDBHelperController for each product's daily
 * turnover and saves the result. When all companies are done it runs four bulk updates, and
 * finally drops the copy and releases the helper.
 */
using System;
using MideZo.Model;
using LinearMonitorCommons.Model;
using EvneNex;
using EvneNex.DB;
using EvneNex.Interface;
using Helper = LinearMonitorCommons.Helper;
using MonitorException = LinearMonitorCommons.MonitorException;

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class ProcessaEstoqueProduto : BaseFechamento
    {
        private readonly IDBHelperController _dBHelperController;

        public ProcessaEstoqueProduto()
        {
            // The DB helper is resolved once per instance through ServiceInjector and reused for
            // every product in a run.
            _dBHelperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }

        public override string Descricao()
        {
            return "Processamento do estoque do produto (define o estoque ideal, mínimo, máximo e crítico)";
        }

        public override int Id()
        {
            return 41;
        }

        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override bool Processar()
        {
            dynamic linearUtil = null;
            string nomeTabela = "";

            try
            {
                int giroProduto = Helper.RecuperarParametro<int>("GIRO_PRODUTO");
                nomeTabela = Util.CriarCopiaTabela("es1", "es1_cod, es1_empresa, es1_ativo, es1_giro", "es1_ativo = 1", "es1_cod, es1_empresa");
                linearUtil = _dBHelperController.InstanciaLinearUtil();
                Produto produto = new Produto(nomeTabela);

                foreach (Empresa empresa in Empresa.TodasComMovimentoEstoque())
                {
                    for (long codigo = produto.PrimeiroCodigoAtivo(empresa.Codigo), ultimo = produto.UltimoCodigoAtivo(empresa.Codigo); codigo <= ultimo; codigo++)
                    {
                        foreach (Produto atual in produto.Ativos(ref codigo, empresa.Codigo, Produto.TipoLista.ProcessamentoEstoque))
                        {
                            // This is a late-bound call on the COM helper, and the same
                            // GIRO_PRODUTO value is passed for every product.
                            atual.GiroDiario =
                                linearUtil.Giro_Diario_Produto(atual.Codigo, atual.Empresa, giroProduto);

                            atual.NomeTabela = "es1";
                            atual.Gravar();
                        }
                    }
                }

                // These static updates run only after every product's GiroDiario has been saved,
                // so they see this run's turnover values.
                Produto.AtualizarEstoqueIdeal();
                Produto.AtualizarEstoqueCritico();
                Produto.AtualizarEstoqueMinimo();
                Produto.AtualizarEstoqueMaximo();

                return true;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                Util.ExcluirCopiaTabela(nomeTabela);
                linearUtil = null;
            }
        }
    }
}
