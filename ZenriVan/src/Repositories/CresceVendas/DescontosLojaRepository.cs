/*
 * Builds a store's CresceVendas promotions from es1b rows joined to es1. The query keeps entries
 * that end after today, are flagged for sending to or exclusive to CresceVendas, and were
 * registered within the requested window, ordered by es1_num. Consecutive rows with the same
 * es1_num fold into one Promocao, each row adding a ProdutoDesconto through PreencherProduto.
 */
using EvneNex.DB;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models.CresceVendas.V2;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Reflection;
using RenveLio.Logging;

namespace ZenriVan.Repositories.CresceVendas
{
    public class DescontosLojaRepository : IDescontosLojaRepository
    {
        private readonly IGalnoNor _logger;

        public DescontosLojaRepository(IGalnoNor logger)
        {
            _logger = logger;
        }

        private ProdutoDesconto PreencherProduto(IDataReader reader)
        {
            // Preco comes from the joined es1 row and PrecoFinal from the es1b row; Limite is set
            // to 1000 for every product.
            return new ProdutoDesconto()
            {
                CodigoProduto = reader["es1_cod"].ToString(),
                Preco = (decimal)reader["es1_prvarejo"],
                Limite = 1000,
                PrecoFinal = (decimal)reader["es1_valor"]
            };
        }

        private IntervaloDesconto PreencherIntervalo(IDataReader reader)
        {
            return new IntervaloDesconto()
            {
                Fim = (DateTime)reader["es1_dtfim"],
                Inicio = (DateTime)reader["es1_dtini"]
            };
        }

        public List<Promocao> BuscarPromocoes(int filial, DateTime? inicio, DateTime fim)
        {
            var promocoes = new List<Promocao>();
            try
            {
                int? ultimoNumero = null;
                var promocao = InicializarObjetoPromocao();

                var comando = $@"select b.es1_num, b.es1_cod, b.es1_valor, e.es1_prvarejo, b.es1_dtini, b.es1_dtfim, b.dtcad from es1b b "
                            + $@"inner join es1 e on e.es1_empresa = b.es1_empresa and e.es1_cod = b.es1_cod "
                            + $@"where b.es1_empresa = {filial} and b.es1_dtfim > '{DateTime.Now:yyyy-MM-dd}' and (es1b_enviaCresceVendas = 1 or es1b_exclusivoCresceVendas = 1) ";

                // With a start date only registrations from inicio to fim are taken; without one,
                // everything registered up to fim.
                if (inicio.HasValue)
                {
                    comando += $@" and b.dtcad between '{inicio:yyyy-MM-dd HH:mm:ss}' and '{fim:yyyy-MM-dd HH:mm:ss}' ";
                }
                else
                {
                    comando += $@" and b.dtcad <= '{fim:yyyy-MM-dd HH:mm:ss}' ";
                }
                // Ordering by es1_num keeps the rows of one promotion together, which the grouping
                // loop below depends on.
                comando += "order by es1_num";

                using (var con = DBHelper.ConexaoBD())
                {
                    IDataReader c;
                    try
                    {
                        c = DBHelper.RecuperaReader(comando, con);
                    }
                    catch (DbException e)
                    {
                        // A query failure is logged with a hint about missing columns and rethrown
                        // as a general exception, which the outer catch logs again before the
                        // empty list is returned.
                        _logger.LogError(e, "Erro ao buscar Promoções Cresce Vendas cadastradas no sistema. Possívelmente as colunas es1b_exclusivoCresceVendas e es1b_enviaCresceVendas não foram criadas corretamente, verifique!","", true);
                        throw new Exception(
                            "Erro ao buscar Promoções Cresce Vendas cadastradas no sistema! Atualize seu DorvaTro, caso o erro persista, entre em contato com o suporte técnico!");
                    }

                    using (c)
                    {
                        // Returns null, not an empty list, when no promotion matches.
                        if (!DBHelper.HasRow(c))
                            return null;

                        while (c.Read())
                        {
                            var produto = PreencherProduto(c);

                            var numero = (int)c["es1_num"];
                            // A new es1_num closes the current promotion: for rows numbered 5, 5,
                            // 8, the third row adds promotion 5 with two products and starts a new
                            // one.
                            if (numero != ultimoNumero && ultimoNumero.HasValue)
                            {
                                promocoes.Add(promocao);
                                promocao = InicializarObjetoPromocao();
                            }

                            // These are overwritten by every row, so each promotion keeps the
                            // registration date and interval of its last row.
                            promocao.DataCadastro = (DateTime)c["dtcad"];
                            promocao.Descontos.Add(produto);
                            promocao.Intervalo = PreencherIntervalo(c);

                            ultimoNumero = numero;
                        }

                        // Adds the promotion still open when the rows run out, in the example
                        // promotion 8 with one product.
                        if (promocoes.LastOrDefault() != promocao)
                            promocoes.Add(promocao);
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
            }

            return promocoes;
        }

        private Promocao InicializarObjetoPromocao()
        {
            return new Promocao
            {
                Descontos = new List<ProdutoDesconto>()
            };
        }
    }
}
