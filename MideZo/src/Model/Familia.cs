/*
 * Lists all families from st_familia, creating one Familia per row with only its Id set from
 * tab_cod.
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
    public class Familia : BaseModel
    {
        #region **** MÉTODOS ****
        /// <summary>
        /// A new list is built on each call; an empty table yields an empty list. With no WHERE or
        /// ORDER BY, row order is up to the database.
        /// </summary>
        public static List<Familia> Todas()
        {
            try
            {
                List<Familia> result = new List<Familia>();

                string sql = "select tab_cod from st_familia";
                using (IDbConnection conexaoBanco = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoBanco, -1, CommandBehavior.Default))
                    {
                        while (rs.Read())
                        {
                            // Each row becomes its own instance before being added, so repeated
                            // tab_cod values produce repeated entries.
                            Familia item = new Familia()
                            {
                                Id = rs.GetInt32(rs.GetOrdinal("tab_cod"))
                            };
                            result.Add(item);
                        }
                    }
                }

                return result;
            }
            catch (Exception ex)
            {
                // Logged and rethrown, so callers never receive a half-filled list from this
                // method.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }

        }
        #endregion
    }
}
