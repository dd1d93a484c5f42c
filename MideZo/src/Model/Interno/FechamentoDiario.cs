/*
 * Checks the daily-closing parameters and throws an alert MonitorException when they are set in a
 * way that stops the caller from proceeding. It also reports the newest closing date before today
 * from the fechamento table.
 */
using System;
using System.Data;
using System.Text;
using LinearMonitorCommons;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    public static class FechamentoDiario
    {
        /// <summary>
        /// Returns normally only when MONITOR_FECHAMENTO_DIARIO is 1 and either both
        /// BKP_AUTO_FECHAMENTO_DIARIO and FECHAMENTO_DIARIO are not "SIM" or idProcessamento is 83.
        /// For example, with the monitor parameter at 1, backup "sim", automatic closing "NÃO" and
        /// id 0, it throws with only the backup line. With the monitor parameter at 0 it always
        /// throws.
        /// </summary>
        public static void VerificarParametrosExecucao(int idProcessamento = 0)
        {
            #region Verifica parametros
            var habilitadoFechamentoDiario = Helper.RecuperarParametro<int>("MONITOR_FECHAMENTO_DIARIO") == 1;
            // ToUpperInvariant makes the comparison case-insensitive, so "sim" also counts.
            var executaBackup = Helper.RecuperarParametro<string>("BKP_AUTO_FECHAMENTO_DIARIO")
                .ToUpperInvariant() == "SIM";
            var executaFechamentoAutomatico = Helper.RecuperarParametro<string>("FECHAMENTO_DIARIO")
                .ToUpperInvariant() == "SIM";

            if (habilitadoFechamentoDiario)
            {
                if ((executaBackup == false && executaFechamentoAutomatico == false) || idProcessamento == 83)
                {
                    return;
                }
            }

            // Lists one line per offending parameter; the message is only built once the early
            // return has been ruled out.
            var mensagem = new StringBuilder();
            if (!habilitadoFechamentoDiario)
            {
                mensagem.Append("Parâmetro MONITOR_FECHAMENTO_DIARIO diferente de 1;\r\n");
            }
            if (executaBackup)
            {
                mensagem.Append("Parâmetro BKP_AUTO_FECHAMENTO_DIARIO diferente de NÃO;\r\n");
            }
            if (executaFechamentoAutomatico)
            {
                mensagem.Append("Parâmetro FECHAMENTO_DIARIO diferente de NÃO;\r\n");
            }

            #endregion

            throw new MonitorException(mensagem.ToString(), MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);
        }

        /// <summary>
        /// Returns the newest fechamento date other than today's, or DateTime.MinValue when there
        /// is none. Exceptions are rethrown unchanged.
        /// </summary>
        public static DateTime UltimaExecucao()
        {
            try
            {
                using (var databaseConnection = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader("select max(data) as data from fechamento where data <> curdate() limit 1", databaseConnection))
                {
                    if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("data")))
                    {
                        return reader.GetDateTime(reader.GetOrdinal("data"));
                    }
                }
                return DateTime.MinValue;
            }
            catch
            {
                throw;
            }
        }
    }
}
