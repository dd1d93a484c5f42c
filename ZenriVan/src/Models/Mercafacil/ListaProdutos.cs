/*
 * Loads the branch's active products into a list that serializes under products, either in full or
 * only those changed or registered since a given time. Both queries extend one base SELECT that
 * joins the product tables with the family, department and section descriptions. They keep only
 * rows with es1_ativo and es1_pdv equal to 1 and stop at LIMIT rows; Preencher turns each row into
 * a Produto.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace ZenriVan.Models.Mercafacil
{
    [DataContract]
    public class ListaProdutos
    {
        /// <summary>
        /// Units outside the listed codes, and null units, are reported as UN; the left joins leave
        /// family, department and group null when no description row matches.
        /// </summary>
        private const string SQL_TODOS = @"select es1p.es1_cod as sku, es1a.es1_codbarra as ean, es1p.es1_desc as product_name, es1.es1_prvarejo AS price, es1.es1_prcusto AS cost,
                          if(es1a.es1_umvenda LIKE 'UN' 
								  OR es1a.es1_umvenda LIKE 'PC'
								  OR es1a.es1_umvenda LIKE 'KG' 
								  OR es1a.es1_umvenda LIKE 'CX' 
								  OR es1a.es1_umvenda LIKE 'LT' 
								  OR es1a.es1_umvenda LIKE 'BD' 
								  OR es1a.es1_umvenda LIKE 'DP'
								  OR es1a.es1_umvenda LIKE 'DZ'
								  OR es1a.es1_umvenda LIKE 'FD'
								  OR es1a.es1_umvenda LIKE 'ML'
								  OR es1a.es1_umvenda LIKE 'SC',es1a.es1_umvenda,'UN') as unit_type, sf.tab_desc as family, sd.tab_desc as department, ss.tab_desc AS 'group', es1.es1_ativo AS active
                          from es1p inner join es1a on es1a.es1_cod = es1p.es1_cod 
                          inner join es1 on es1.es1_cod = es1p.es1_cod 
                          left join st_familia sf on es1p.es1_familia = sf.tab_cod 
                          left join st_departamento sd on es1p.es1_departamento = sd.tab_cod 
                          left join st_secao ss on es1p.es1_secao = ss.tab_cod";

        /// <summary>
        /// Caps each query's row count; with no ORDER BY, the query does not fix which rows remain
        /// when more than this match.
        /// </summary>
        private const int LIMIT = 69000;

        [DataMember(Name = "products")]
        public List<Produto> Produtos { get; set; }

        public static ListaProdutos Todos(int filial)
        {
            var list = new ListaProdutos { Produtos = new List<Produto>() };
            var query = SQL_TODOS + $" where es1.es1_empresa = {filial} and es1.es1_ativo = 1 and es1.es1_pdv = 1 limit {LIMIT}";

            using (var conn = DBHelper.ConexaoBD(BancoConexao.DBLinear))
            {
                using (var reader = DBHelper.RecuperaReader(query, conn, -1, CommandBehavior.Default))
                {
                    while (reader.Read())
                    {
                        list.Produtos.Add(Preencher(reader));
                    }
                }
            }

            return list;
        }

        public static ListaProdutos Alteracoes(DateTime dataBusca, int filial)
        {
            var list = new ListaProdutos { Produtos = new List<Produto>() };
            // The change check joins date and time, but registration is compared by day only, so
            // with dataBusca at 14:00 a product registered earlier that same day is still
            // included.
            var query = SQL_TODOS + $" where (CAST(CONCAT(es1.es1_dtalteracao,' ',es1.es1_hralteracao)AS DATETIME) >= '{dataBusca:yyyy-MM-dd HH:mm:ss}' || es1.es1_dtcad >= '{dataBusca:yyyy-MM-dd}' ) and es1.es1_empresa = {filial} and es1.es1_ativo = 1 and es1.es1_pdv = 1 limit {LIMIT}";

            using (var conn = DBHelper.ConexaoBD(BancoConexao.DBLinear))
            {
                using (var reader = DBHelper.RecuperaReader(query, conn, -1, CommandBehavior.Default))
                {
                    while (reader.Read())
                    {
                        list.Produtos.Add(Preencher(reader));
                    }
                }
            }
            return list;
        }

        /// <summary>
        /// Nullable text columns go through ToString and become empty on null, while name, price,
        /// cost and unit are cast directly and need non-null values of those types. active is read
        /// as a number, so any nonzero value maps to true.
        /// </summary>
        private static Produto Preencher(IDataReader reader)
        {
            return new Produto
            {
                Codigo = reader["sku"].ToString(),
                CodBarras = reader["ean"].ToString(),
                Nome = (string) reader["product_name"],
                Preco = (decimal) reader["price"],
                Custo = (decimal)reader["cost"],
                UM = (string)reader["unit_type"],
                Departamento = reader["department"].ToString(),
                Familia = reader["family"].ToString(),
                Secao = reader["group"].ToString(),
                Ativo = Convert.ToBoolean(Convert.ToInt16(reader["active"]))
            };
        }
    }
}
