/*
 * Drops leftover work tables from the configured database. It lists the tables whose names end in
 * fifteen digits and that were created at least two days ago, reading the full list on one
 * connection. It then runs a DROP for each table over a second connection.
 */
#region using directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using LinearMonitorCommons;
using EvneNex.DB;
using static EvneNex.Repositorio;

#endregion

namespace MideZo.Modules.Processamentos.Fechamento
{
    public sealed class ApagarTabelasTemporarias : BaseFechamento
    {
        public override int Id() { return 81; }

        public override string Descricao() { return "Apagar Tabelas Temporárias"; }

        public override bool Processar()
        {
            // A value of 1 stops the step with a MonitorException, and any other value lets the
            // cleanup go ahead.
            if (Helper.RecuperarParametro<int>("MANTER_TABELAS_TEMPORARIAS") == 1)
            {
                throw new MonitorException("Parâmetro MANTER_TABELAS_TEMPORARIAS diferente de 0");
            }

            var tabelas = RetornaTabelasTemporarias();

            // Doubling backticks keeps each name a single quoted identifier, and IF EXISTS skips,
            // without error, any table that has gone since the listing.
            var dropTemp = tabelas.Select(tabela => $"DROP TABLE IF EXISTS `{tabela.Replace("`", "``")}`");

            using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                foreach (var drop in dropTemp)
                {
                    DBHelper.ExecutaInstrucaoSQL(drop, conn);
                }
            }

            return true;
        }

        private static List<string> RetornaTabelasTemporarias()
        {
            try
            {
                var tabelasTemporarias = new List<string>();

                string query = " SELECT TABLE_NAME as nome_tabela";
                query += " FROM information_schema.TABLES";
                // Backslashes and single quotes in the schema name are doubled for the string
                // literal. The cutoff is midnight two days back, so a table created later on that
                // day is left for a later run.
                query += $" WHERE table_schema = '{Ini.NomeBanco?.Replace("\\", "\\\\").Replace("'", "''")}' AND RIGHT(TABLE_NAME, 15) REGEXP '^([0-9]{{15}})$' AND create_time <= DATE_SUB(CURDATE(), INTERVAL 2 DAY)";

                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(query, conn))
                {
                    while (reader.Read())
                    {
                        tabelasTemporarias.Add(reader.GetString(reader.GetOrdinal("nome_tabela")));
                    }
                }

                return tabelasTemporarias;
            }
            catch
            {
                throw;
            }
        }
    }
}
