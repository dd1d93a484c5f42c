/*
 * Returns the unit value from the latest cma row for a product. A stored parameter decides whether
 * the search is limited to one company. The result is 0 when no row matches.
 */
using LinearMonitorCommons;
using System;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class NotaFiscalEntradaItem
    {
        public static decimal UltimoPrecoCompra(long codigoProduto, long codigoEmpresa)
        {
            try
            {
                var tipoBuscaUltimaCompra = Helper.RecuperarParametro<Int32>("PC_ULTIMA_COMPRA");
                var sqlExecute = String.Format(@"select cma_vunit from cma where es1_cod = {0}", codigoProduto);
                // Only the value 2 adds the company filter on cmd_empresa. Any other value
                // searches across all companies.
                if (tipoBuscaUltimaCompra == 2)
                {
                    sqlExecute += String.Format(@" and cmd_empresa = {0}", codigoEmpresa);
                }
                // Newest cma_data first with limit 1 keeps only the most recent purchase.
                sqlExecute += @" order by cma_data desc limit 1";

                // The connection comes from LinearMonitorCommons.DB.DBHelper, while the reader
                // comes from EvneNex.DB.DBHelper.
                using (IDbConnection conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sqlExecute, conn))
                    {

                        if (reader.Read())
                        {
                            return reader.GetDecimal(reader.GetOrdinal("cma_vunit"));
                        }
                        else
                        {
                            // No match returns 0, which looks the same as a stored unit value of
                            // 0.
                            return 0;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged with the current method and then rethrown to the caller.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

        }
    }
}
