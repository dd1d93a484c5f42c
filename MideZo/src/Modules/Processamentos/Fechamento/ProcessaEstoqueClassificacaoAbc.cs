/*
 * Sets each active product's minimum and maximum stock from its daily turnover and its ABC class.
 * Processar runs only when PROD_CALCULA_ESTOQUE_MIM_MAX is 1 and reads products through a
 * temporary copy of es1. For each company with stock movement it loads that company's day counts
 * per class and multiplies them by GiroDiario. The copy is dropped in finally whether or not the
 * run succeeds.
 */
using System;
using System.Collections.Generic;
using MideZo.Model;
using Helper = LinearMonitorCommons.Helper;

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class ProcessaEstoqueClassificacaoAbc : BaseFechamento
    {
        public override int Id()
        {
            return 36;
        }

        public override string Descricao()
        {
            return "Processamento do estoque do produto de acordo com sua classificação ABC";
        }

        private Dictionary<Produto.Classe, int> ParametroDiasEstoqueMaximo(long codigoEmpresa)
        {
            try
            {
                // The parameter is a semicolon-separated list for classes A, B and C in that
                // order, e.g. "30;20;10" gives A=30, B=20, C=10. Extra entries are ignored, fewer
                // than three throw IndexOutOfRangeException, and a non-integer entry throws
                // FormatException.
                string[] dias = Helper.RecuperarParametro<string>("PROD_CALCULA_ESTOQUE_MAX_DIAS", codigoEmpresa).Split(';');

                Dictionary<Produto.Classe, int> dicionario = new Dictionary<Produto.Classe, int>();
                dicionario[Produto.Classe.A] = int.Parse(dias[0]);
                dicionario[Produto.Classe.B] = int.Parse(dias[1]);
                dicionario[Produto.Classe.C] = int.Parse(dias[2]);

                return dicionario;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private Dictionary<Produto.Classe, int> ParametroDiasEstoqueMinimo(long codigoEmpresa)
        {
            try
            {
                // Uses the same three-entry A;B;C format as the maximum parameter and is read per
                // company.
                string[] dias = Helper.RecuperarParametro<string>("PROD_CALCULA_ESTOQUE_MIM_DIAS", codigoEmpresa).Split(';');

                Dictionary<Produto.Classe, int> dicionario = new Dictionary<Produto.Classe, int>();
                dicionario[Produto.Classe.A] = int.Parse(dias[0]);
                dicionario[Produto.Classe.B] = int.Parse(dias[1]);
                dicionario[Produto.Classe.C] = int.Parse(dias[2]);

                return dicionario;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public override bool Processar()
        {
            string nomeTabela = "";

            try
            {
                if (Helper.RecuperarParametro<int>("PROD_CALCULA_ESTOQUE_MIM_MAX") != 1)
                    throw new LinearMonitorCommons.MonitorException("Parâmetro PROD_CALCULA_ESTOQUE_MIM_MAX = 0.", LinearMonitorCommons.MonitorExceptionEnum.Types.Alerta);

                nomeTabela = Util.CriarCopiaTabela("es1", "es1_cod, es1_empresa, es1_ativo, es1_estminimo, es1_estmaximo, es1_giro, es1_classeabc", "es1_ativo = 1", "es1_cod, es1_empresa");

                Produto produto = new Produto(nomeTabela);
                foreach (Empresa empresa in Empresa.TodasComMovimentoEstoque())
                {
                    Dictionary<Produto.Classe, int> diasEstoqueMaximo = ParametroDiasEstoqueMaximo(empresa.Codigo);
                    Dictionary<Produto.Classe, int> diasEstoqueMinimo = ParametroDiasEstoqueMinimo(empresa.Codigo);

                    // codigo is passed by ref into Ativos, so Ativos can move it forward past the
                    // products it returned and the loop resumes from there.
                    for (long codigo = produto.PrimeiroCodigoAtivo(empresa.Codigo), ultimo = produto.UltimoCodigoAtivo(empresa.Codigo); codigo <= ultimo; codigo++)
                    {
                        foreach (Produto atual in produto.Ativos(ref codigo, empresa.Codigo, Produto.TipoLista.CalculoEstoqueClassificacaoAbc))
                        {
                            // Example: GiroDiario 2.5 with class A at 30 maximum days and 10
                            // minimum days gives EstoqueMaximo 75 and EstoqueMinimo 25. A class
                            // missing from the dictionaries throws KeyNotFoundException.
                            atual.EstoqueMaximo = atual.GiroDiario * diasEstoqueMaximo[atual.ClasseAbc];
                            atual.EstoqueMinimo = atual.GiroDiario * diasEstoqueMinimo[atual.ClasseAbc];
                            // The product was read through the copy, so its table name is set back
                            // to es1 before Gravar.
                            atual.NomeTabela = "es1";
                            atual.Gravar();
                        }
                    }
                }

                return true;
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                Util.ExcluirCopiaTabela(nomeTabela);
            }
        }
    }
}
