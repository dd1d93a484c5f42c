/*
 * Loads one order's items, together with the header, delivery-app and customer fields, for the
 * company whose CNPJ is given, and returns them as one DataTable in a DataSet. The number is
 * matched against a different order column depending on tipoImportacaoPedido. Errors are logged
 * and rethrown.
 */
using System;
using System.Data;
using System.Threading.Tasks;
using DorveTo.Interfaces.SGRApi.Pedidos;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Repositories.SGRApi
{
    public class PedidosSgrApiRepository : IPedidosSgrApiRepository
    {
        /// <summary>
        /// The result holds one row per pv2 item that passes the joins. If nothing matches, the
        /// table is empty but still present.
        /// </summary>
        public async Task<DataSet> TrazerPedido(long nPedido, string cnpj, int tipoImportacaoPedido)
        {
            DataSet dataSet = new DataSet();
            string sql;
            // Same company lookup as in the load repository. Only the CNPJ passes through
            // LiteralSql.
            string filial = DBHelper.LerNome("empresa", "emp_cgc = '" + LiteralSql(cnpj) + "'", "emp_codigo", "N", "", "");
            try
            {
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.SqlServer))
                {
                    sql = "SELECT pv1.pv1_cod, pv1.pv1_dav, pv1.pv1_prevenda, pv1.pv1_pedcompracliente, pv2.pv2_cancelado, pv2.es1_cod, pv2_desconto, pv2.pv1_empresa, es1p.es1_desc, pv2.pv2_quant, pv2.pv2_VUnit, pv2.pv2_TotItem, pv1.cg1_cod, cg1.cg1_nome, es1p.es1_codbarra, pv1.pv1_impresso, pv1.pv1_cupom, pv2_ifood.ifood_observacoes,pv1_ifood.pv1_frete, pv1_ifood.pv1_despesas, pv1_ifood.pv1_desconto ";
                    sql += "FROM pv2 ";
                    sql += "left outer join pv1 on pv1.pv1_cod = pv2.pv1_cod and pv1.pv1_empresa = pv2.pv1_empresa ";
                    // The left join to pv1_ifood keeps orders that have no delivery-app record,
                    // and their app columns come back null.
                    sql += "LEFT OUTER JOIN pv1_ifood ON pv1_ifood.pv1_cod = pv1.pv1_cod AND pv1_ifood.pv1_empresa = " + filial + " ";
                    // App items are matched by order id, product and position. ordenacao counts
                    // from 0 while pv2_nitem counts from 1, so ordenacao 0 pairs with item 1.
                    sql += "LEFT OUTER JOIN pv2_ifood ON pv2_ifood.id_order = pv1_ifood.id AND pv2_ifood.es1_cod  = pv2.es1_cod AND (pv2_ifood.ordenacao + 1) = pv2.pv2_nitem ";
                    // The inner joins drop any item whose product has no es1p row or whose order
                    // has no matching cg1 customer.
                    sql += "INNER JOIN  es1p ON es1p.es1_cod = pv2.es1_cod ";
                    sql += "inner join cg1 on cg1.cg1_cod = pv1.cg1_cod ";
                    // 1 matches the order code, 2 the DAV number and 3 the pre-sale number. 4 and
                    // any other value match either the DAV or the pre-sale number.
                    switch (tipoImportacaoPedido)
                    {
                        case 1:
                            sql += $"where pv1.pv1_cod = {nPedido} And pv1.pv1_empresa = {filial}";
                            break;
                        case 2:
                            sql += $"where pv1.pv1_dav = {nPedido} And pv1.pv1_empresa = {filial}";
                            break;
                        case 3:
                            sql += $"where pv1.pv1_prevenda = {nPedido} And pv1.pv1_empresa =  {filial}";
                            break;
                        case 4:
                            sql += $"where (pv1.pv1_dav = {nPedido} or pv1.pv1_prevenda = {nPedido}) And pv1.pv1_empresa = {filial}";
                            break;
                        default:
                            sql += $"where (pv1.pv1_dav = {nPedido} or pv1.pv1_prevenda = {nPedido}) And pv1.pv1_empresa = {filial}";
                            break;
                    }

                    using (IDataReader reader = DBHelper.RecuperaReader(sql, connection))
                    {
                        // Filled row by row: DataTable.Load keys the table on the order's key columns
                        // and would keep one item per order.
                        DataTable table = new DataTable();
                        for (int i = 0; i < reader.FieldCount; i++) table.Columns.Add(reader.GetName(i), reader.GetFieldType(i));
                        // GetValues copies the whole row into a fresh array, and each array
                        // becomes one new row.
                        while (reader.Read()) { var valores = new object[reader.FieldCount]; reader.GetValues(valores); table.Rows.Add(valores); }
                        dataSet.Tables.Add(table);
                    }
                }
            }
            catch (Exception ex)
            {
                Util.CriarLog("Erro ao consultar pedido: " + ex.Message + " StackTrace: " + ex.StackTrace, "PedidosSgrApiRepository", "TrazerPedido");
                throw;
            }

            return dataSet;
        }

        private static string LiteralSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
