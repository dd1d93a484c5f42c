/*
 * Loads the items of one sale coupon from the store's sale log table for that date, joined with
 * product, stock and classification tables. CarregarLista first checks that the table exists and
 * counts the matching log rows. Only when the count is positive does it run the full join and map
 * each row with Preencher.
 */
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Services;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvneNex.DB;

namespace ZenriVan.Repositories
{
    public class ItemCupomRepository : IItemCupomRepository
    {
        private readonly NomesTabelaService _nomeTabelas;

        public ItemCupomRepository()
        {
            _nomeTabelas = new NomesTabelaService();
        }
        /// <summary>
        /// The decimal columns are unboxed directly, so a DBNull or non-decimal value throws
        /// InvalidCastException. Text columns from the left joins turn DBNull into an empty string.
        /// QuantidadePack is always 1.
        /// </summary>
        private ItemCupom Preencher(IDataReader reader)
        {
            ItemCupom itemCupom = new ItemCupom()
            {
                Nome = reader["product_name"].ToString(),
                Codigo = reader["sku"].ToString(),
                CodigoBarras = reader["ean"].ToString(),
                Departamento = reader["departmento"].ToString(),
                Familia = reader["familia"].ToString(),
                Grupo = reader["secao"].ToString(),
                ValorUnitario = (decimal)reader["valor_unitario"],
                Quantidade = (decimal)reader["quantidade"],
                QuantidadePack = 1,
                Desconto = (decimal)reader["desconto"],
                Acrescimo = (decimal)reader["acrescimo"],
                UnidadeMedida = reader["unidade_medida"].ToString(),
                Total = (decimal)reader["total"],
            };
            return itemCupom;
        }
        /// <summary>
        /// The count sizes the list and decides whether the join query runs. Because the count does
        /// not join the product tables, the list may end up with fewer rows than counted. A missing
        /// table or a zero count returns an empty read-only array, on which Add throws
        /// NotSupportedException.
        /// </summary>
        public IList<ItemCupom> CarregarLista(int loja, string cupom, int caixa, DateTime data)
        {
            var nomeTabelaLog = _nomeTabelas.TabelaLogVenda(loja, data);

            if (DBHelper.TabelaExistente(nomeTabelaLog))
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
                {
                    int quantidade = 0;
                    using (var command = conexao.CreateCommand())
                    {
                        command.CommandText = QueryQuantidade(nomeTabelaLog, cupom, caixa, data);
                        quantidade = Convert.ToInt32(command.ExecuteScalar());
                    }

                    if (quantidade > 0)
                    {
                        List<ItemCupom> lista = new List<ItemCupom>(quantidade);
                        using (IDataReader reader = DBHelper.RecuperaReader(QueryBusca(nomeTabelaLog, cupom, caixa, data), conexao))
                        {
                            while (reader.Read())
                            {
                                lista.Add(Preencher(reader));
                            }
                        }
                        return lista;
                    }
                }
            }
            return Array.Empty<ItemCupom>();
        }

        /// <summary>
        /// cupom is escaped and quoted, but MySQL compares it numerically with the unsigned cast of
        /// v.cupom, so leading zeros on either side are ignored: 0123 matches a stored 000123. The
        /// CASE keeps only rows with tipo 1, or tipo 2 with reproccanc 1.
        /// </summary>
        private string QueryBusca(string tabelaLogVenda, string cupom, int caixa, DateTime data)
        {
            string query =
            "SELECT p.es1_desc AS product_name, p.es1_cod AS sku, v.codbusca AS ean, v.prunit AS valor_unitario, v.quant AS quantidade, v.total AS total, " +
            "v.desconto AS desconto, v.acrescimo AS acrescimo, e.es1_um AS unidade_medida, " +
            "sf.tab_desc AS familia, sd.tab_desc AS departmento, ss.tab_desc AS 'secao' " +
            $"FROM {tabelaLogVenda} v INNER JOIN es1p p ON v.codprod = p.es1_cod INNER JOIN es1 e ON v.codprod = e.es1_cod and cast(v.loja as unsigned) = e.es1_empresa " +
            $"left join st_familia sf on p.es1_familia = sf.tab_cod left join st_departamento sd on p.es1_departamento = sd.tab_cod left join st_secao ss on p.es1_secao = ss.tab_cod " +
            $"where CAST(v.cupom AS UNSIGNED) = '{MySqlHelper.EscapeString(cupom ?? string.Empty)}' and v.caixa = {caixa} and v.data = '{data:yyyy-MM-dd}' " +
            "and (CASE WHEN tipo = 2 AND reproccanc = 1 THEN 0 when tipo = 1 then 0 ELSE 1 end) = 0";
            return query;
        }
        /// <summary>
        /// Applies the same filter as QueryBusca without the joins and counts the matching rows of
        /// the log table.
        /// </summary>
        private string QueryQuantidade(string tabelaLogVenda, string cupom, int caixa, DateTime data)
        {
            string query =
            "SELECT count(cupom) from " +
            $"{tabelaLogVenda} v " +
            $"where CAST(v.cupom AS UNSIGNED) = '{MySqlHelper.EscapeString(cupom ?? string.Empty)}' and v.caixa = {caixa} and v.data = '{data:yyyy-MM-dd}' " +
            "and (CASE WHEN tipo = 2 AND reproccanc = 1 THEN 0 when tipo = 1 then 0 ELSE 1 end) = 0";
            return query;
        }
    }
}
