/*
 * Gives repositories a helper that drops a table through DBHelper, optionally with "if exists",
 * and on failure either rethrows or returns false.
 */
using System;
using EvneNex.DB;

namespace ZenriVan.Repositories
{
    public abstract class BaseRepository
    {
        protected bool DropTable(string tabela, bool ifExists = false, bool retornaErro = true)
        {
            try
            {
                return DBHelper.ExecutaInstrucaoSQL("drop table " + (ifExists ? "if exists" : "") + " " + tabela);
            }
            catch (Exception)
            {
                if (retornaErro)
                {
                    throw;
                }

                return false;
            }
        }
    }
}
