/*
 * Loads a payment condition's code from table fn4: it queries by the given code, reads at most one
 * row and stores fn4_cod in Codigo.
 */
using LinearMonitorCommons.DB;
using System;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class CondicaoPagamento
    {
        #region **** ATRIBUTOS ****
        public long Codigo { get; set; }
        #endregion

        #region **** METODOS ****
        /// <summary>
        /// If no fn4 row matches, the reader yields nothing and Codigo is left unchanged rather
        /// than reset.
        /// </summary>
        public void CarregarObjeto(long codigo)
        {
            try
            {
                string sql = string.Format("select fn4_cod from fn4 where fn4_cod = {0}", codigo);

                using (IDbConnection conexaoBanco = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoBanco, -1))
                    {
                        if (rs.Read())
                        {
                            this.Codigo = rs.GetInt32(rs.GetOrdinal("fn4_cod"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown, so a failed lookup still reaches the
                // caller instead of leaving Codigo silently untouched.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }

        }
        #endregion
    }
}
