/*
 * Builds the full list of departments from st_departamento, one Departamento per row, with only
 * the inherited Id filled from tab_cod.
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
    public class Departamento : BaseModel
    {
        #region **** MÉTODOS ****
        /// <summary>
        /// Reads every row with no filter or ordering, so the list follows whatever order the
        /// database returns; an empty table gives an empty list, not null.
        /// </summary>
        public static List<Departamento> Todos()
        {
            try
            {
                List<Departamento> result = new List<Departamento>();

                string sql = "select tab_cod from st_departamento";
                using (IDbConnection conexaoBanco = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (IDataReader rs = EvneNex.DB.DBHelper.RecuperaReader(sql, conexaoBanco, -1, CommandBehavior.Default))
                    {
                        while (rs.Read())
                        {
                            result.Add(new Departamento() { Id = rs.GetInt32(rs.GetOrdinal("tab_cod")) });
                        }
                    }
                }

                return result;
            }
            catch (Exception ex)
            {
                // On any failure the error is logged and rethrown, so no partial list is returned
                // to the caller.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }

        }
        #endregion
    }
}
