/*
 * Loads the active component products of a composite product: one query against es1c picks rows
 * for an item and company, and each row is resolved to a full Produto by code and company. The
 * composite object and its product list are built together and returned even when no row matches,
 * so callers get an empty list rather than null.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class ProdutoComposto : BaseModel
    {
        public List<Produto> Produtos { get; set; }

        /// <summary>
        /// Runs the given query and turns each row's es1_cod and es1_empresa into a Produto,
        /// passing the reader to AlimentaValoresCorrentes on every row as well. Any exception is
        /// logged and rethrown, so no partial result is returned.
        /// </summary>
        private static ProdutoComposto LocalizarProdutoComposto(string query)
        {
            try
            {
                var produtos = new List<Produto>();
                var produtoComposto = new ProdutoComposto { Produtos = produtos };

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader qry = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        while (qry.Read())
                        {
                            int codigo = qry.GetInt32(qry.GetOrdinal("es1_cod"));
                            int empresaCodigo = Convert.ToInt32(qry.GetValue(qry.GetOrdinal("es1_empresa")));
                            Produto produto = Produto.LocalizarPorCodigo(codigo, empresaCodigo);

                            produtoComposto.AlimentaValoresCorrentes(qry);
                            produtos.Add(produto);
                        }
                    }
                }

                return produtoComposto;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        public static ProdutoComposto LocalizarPorCodigo(long codigoProduto, int codigoEmpresa)
        {
            var query = "select es1_cod, es1_empresa";
            query += " from es1c";
            query += $" where es1_item = {codigoProduto} and es1_empresa = {codigoEmpresa} and es1_ativo = 1";

            return LocalizarProdutoComposto(query);
        }
    }

}
