/*
 * Loads a buyer's code from table cg9 by querying for the given code and copying the matching
 * cg9_cod back into Codigo.
 */
using LinearMonitorCommons.DB;
using System;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class Comprador
    {
        #region **** ATRIBUTOS ****
        public long Codigo { get; set; }
        #endregion

        #region **** METODOS ****
        /// <summary>
        /// Codigo is set only when the query returns a row; if no row matches, Codigo keeps
        /// whatever value it had before the call.
        /// </summary>
        public void CarregaObjeto(long codigo)
        {
            try
            {
                string sql = string.Format("select cg9_cod from cg9 where cg9_cod = {0}", codigo);
                using (IDbConnection conexaoBanco = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoBanco, -1))
                    {
                        if (rs.Read())
                        {
                            this.Codigo = rs.GetInt32(rs.GetOrdinal("cg9_cod"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged with this method's metadata and then rethrown, so callers
                // still see the original exception.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
        }
        #endregion
    }
}
