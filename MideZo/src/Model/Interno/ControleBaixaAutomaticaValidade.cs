/*
 * Reads and writes the last run time of a routine gated by the CONTROLE_VALIDADE_BAIXA_AUTOMATICA
 * parameter, kept in the baixa_validadeProd column of versao_data. The update touches every row,
 * while reads take the first row returned. Both readers go through RecuperaDataExecucao, which
 * logs and rethrows failures.
 */
using System;
using System.Data;
using System.Reflection;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    public static class ControleBaixaAutomaticaValidade
    {
        /// <summary>
        /// True only when the parameter equals 1; each get calls RecuperarParametro again.
        /// </summary>
        public static bool Habilitado
        {
            get
            {
                var parametroDiasAnterioresBaixa =
                Helper.RecuperarParametro<int>("CONTROLE_VALIDADE_BAIXA_AUTOMATICA");
                return parametroDiasAnterioresBaixa == 1;
            }
        }

        public static DateTime UltimaExecucao()
        {
            try
            {
                // Returns DateTime.MinValue when there is no row or the column is NULL.
                return RecuperaDataExecucao("select baixa_validadeProd from versao_data  limit 1");
            }
            catch
            {
                throw;
            }
        }

        public static void AtualizarUltimaExecucao()
        {
            try
            {
                var dtAgora = Helper.DataSistema();
                // Stamps the current system date from Helper.DataSistema into every row of
                // versao_data.
                BaseModel.ExecutaQuery("update versao_data set baixa_validadeProd = '" + Helper.FormataData(dtAgora, 0) + "'");
            }
            catch
            {
                throw;
            }
        }

        public static DateTime UltimaExecucaoFechamento()
        {
            try
            {
                // Returns the stored time only when it equals the latest date in fechamento;
                // otherwise no row matches and DateTime.MinValue comes back.
                return RecuperaDataExecucao("select baixa_validadeProd from versao_data where baixa_validadeprod = (select max(data) from fechamento)");
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Reads baixa_validadeProd from the first row of the given query. Any error is logged and
        /// then rethrown, so callers see the exception.
        /// </summary>
        private static DateTime RecuperaDataExecucao(string query)
        {
            var dtUltimaExecucao = DateTime.MinValue;

            try
            {
                using (var databaseConnection = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader(query, databaseConnection))
                {
                    if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("baixa_validadeProd")))
                    {
                        dtUltimaExecucao = reader.GetDateTime(reader.GetOrdinal("baixa_validadeProd"));
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }

            return dtUltimaExecucao;
        }
    }
}
