using System;
using System.Data;
using System.Data.SQLite;
using GalvaLia.Data.Data.DataBasePDV;

namespace GalvaLia.Data.Model
{
    /// <summary>
    /// Queries on the register's SQLite files (cfe.db3 and plu.db3).
    /// </summary>
    public static class BaseModel
    {
        /// <summary>
        /// Runs a statement on cfe.db3. With ignorarErro an error is swallowed and false returned
        /// (used for the CREATE/INSERT OR IGNORE set-up statements).
        /// </summary>
        public static bool ExecutaQueryCfe(string query, bool ignorarErro = false)
        {
            try
            {
                using (var conexao = DBHelper.ConexaoBD(DBHelper.Cfe))
                using (var command = new SQLiteCommand(query, conexao))
                {
                    command.ExecuteNonQuery();
                    return true;
                }
            }
            catch (Exception)
            {
                if (ignorarErro)
                    return false;
                throw;
            }
        }

        public static DataTable ExecutaQueryDTCfe(string query) => ExecutaQueryDT(query, DBHelper.Cfe);

        public static DataTable ExecutaQueryDTPlu(string query) => ExecutaQueryDT(query, DBHelper.Plu);

        private static DataTable ExecutaQueryDT(string query, string arquivo)
        {
            var dt = new DataTable();
            using (var conexao = DBHelper.ConexaoBD(arquivo))
            using (var adapter = new SQLiteDataAdapter(query, conexao))
            {
                adapter.Fill(dt);
            }
            return dt;
        }

        public static T DeserializeJSon<T>(string jsonData) => DBHelper.DeserializeJSon<T>(jsonData);
    }
}
