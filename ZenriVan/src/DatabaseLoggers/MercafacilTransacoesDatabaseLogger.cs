/*
 * Writes error records into a MySQL table named for the current year and month, creating that
 * table on first use in a month. The table name and the time it was resolved are cached in a
 * static field shared by all instances, and the name is rebuilt when the month changes. A failure
 * while writing is reported through Logger<...>.LogError instead of being thrown.
 */
using RenveLio.Logging;
using MySql.Data.MySqlClient;
using System;
using System.Collections.Generic;
using EvneNex.Model;
using static EvneNex.Repositorio;

namespace ZenriVan.DatabaseLoggers
{
    internal class MercafacilTransacoesDatabaseLogger : IDatabaseLogger
    {
        /// <summary>
        /// A default pair means nothing is cached yet; the date key drives the monthly rollover
        /// check in NomeTabela.
        /// </summary>
        static KeyValuePair<DateTime, string> _tabelaLogErro = new KeyValuePair<DateTime, string>();

        public void LogError(Exception exception, string mensagem, LogLevel level, string id = "")
        {
            try
            {
                // Keeps the first three letters of the level name in upper case, e.g. a level
                // named Warning gives "WAR", matching the CHAR(3) level column.
                string levelCode = level.ToString().Substring(0, 3).ToUpper();

                // Single and double quotes are stripped from the message and exception text, and
                // every value is passed through MySqlHelper.EscapeString before being spliced into
                // the insert text.
                BaseModel.ExecutaQuery(
                    "insert into " + NomeTabela() + " (id, mensagem, level, stack_trace) values('" + MySqlHelper.EscapeString(id ?? "") + "','" +
                    MySqlHelper.EscapeString((mensagem ?? "").Replace("'", "").Replace("\"", "") + ": " + (exception.Message ?? "").Replace("'", "").Replace("\"", ""))
                    + "','" + MySqlHelper.EscapeString(levelCode) + "','"
                    + MySqlHelper.EscapeString(exception.StackTrace ?? "") + "')");
            }
            catch (Exception ex)
            {
                Logger<MercafacilTransacoesDatabaseLogger>.LogError(ex, "Erro inesperado ao tentar gavar o log no banco de dados.");
            }
        }

        private string NomeTabela()
        {
            // The name is rebuilt when nothing is cached, the cached name is blank, or the cached
            // year-month differs from now, e.g. a name cached in one month and read in the next.
            if (_tabelaLogErro.Equals(new KeyValuePair<DateTime, string>()) ||
                string.IsNullOrWhiteSpace(_tabelaLogErro.Value) ||
                _tabelaLogErro.Key.ToString("yyyy-MM") != DateTime.Now.ToString("yyyy-MM"))
            {
                // yyMM gives a two-digit year and a two-digit month between the fixed prefix and
                // suffix.
                var nomeTabela = "logmercafacil" + DateTime.Now.ToString("yyMM") + "erro";
                // The cache is updated only when the create query reports success. Otherwise the
                // previous value is returned: last month's table name, or null if nothing was
                // cached yet.
                if (BaseModel.ExecutaQuery("CREATE TABLE IF NOT EXISTS `" + nomeTabela +
                                           "` ( `data` TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP, `id` CHAR(36) NULL DEFAULT NULL, `mensagem` VARCHAR(250) NULL DEFAULT NULL, `level` CHAR(3) NOT NULL, `stack_trace` TEXT NULL ) " +
                                           "ENGINE = " + Ini.Engine))
                {
                    _tabelaLogErro = new KeyValuePair<DateTime, string>(DateTime.Now, nomeTabela);
                }
            }

            return _tabelaLogErro.Value;
        }
    }
}
