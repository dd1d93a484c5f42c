/*
 * Rebuilds the repository database's help_gman table as a copy of the main database's help_gman
 * rows for this installation's CNPJ.
 */
using System;
using System.Reflection;
using EvneNex;
using EvneNex.DB;
using static EvneNex.Repositorio;

internal class MonitorConfigMysql
{
    public static void Recriar()
    {
        try
        {
            var sqlDrop = $"DROP TABLE IF EXISTS {Ini.NomeBancoRepositorio}.help_gman";

            // Backslashes and single quotes are doubled so the CNPJ fits inside the quoted SQL
            // literal.
            var cnpj = DBHelper.RecuperaCnpj()?.Replace("\\", "\\\\").Replace("'", "''");

            // CREATE ... SELECT builds the table with an auto-increment id and the selected
            // columns and fills it in one statement.
            var sql = $@"CREATE TABLE IF NOT EXISTS {Ini.NomeBancoRepositorio}.help_gman 
                                       (id INT(10) NOT NULL AUTO_INCREMENT, PRIMARY KEY(id)) ENGINE={Ini.Engine} 
                                       SELECT * FROM {Ini.NomeBanco}.help_gman 
                                       where customer_id = '{cnpj}' ";

            using (var con = DBHelper.ConexaoBD(BancoConexao.repositorio))
            {
                // The drop runs first on the same connection, so CREATE IF NOT EXISTS always makes
                // a fresh table.
                DBHelper.ExecutaInstrucaoSQL(sqlDrop, false, con);
                DBHelper.ExecutaInstrucaoSQL(sql, false, con);
            }
        }
        catch (Exception ex)
        {
            // Errors are logged, then passed on to the caller.
            DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
            throw;
        }
    }
}
