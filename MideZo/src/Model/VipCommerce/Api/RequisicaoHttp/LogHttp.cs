/*
 * Records every API exchange in a log table and keeps only the last fifteen days of rows.
 * EscreverLogRequisicao creates the table on first use, inserts one row per response and then
 * deletes old rows on the same connection. Any error is passed to DBHelper.TrataErroLog and
 * rethrown, so a logging failure reaches the code that made the request.
 */
using System;
using System.Net.Http;
using System.Reflection;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Model.VipCommerce.Api.RequisicaoHttp
{
    public class LogHttp
    {
        private const string NomeTabela = "logs_integracao_vipcommerce_api";
        public static void EscreverLogRequisicao(string json, HttpResponseMessage response)
        {
            try
            {
                // Checked on every call, so the table appears with the first logged request and
                // needs no separate setup step.
                if (!BaseModel.TabelaExiste(NomeTabela))
                {
                    CriarTabelaLogIntegracao();
                }

                // The URL and request body have backslashes and single quotes doubled, and
                // executado_com_sucesso gets 1 or 0. The response body instead has each single
                // quote replaced by an asterisk and each newline by a space, so a reply of
                // {"msg":"it's"} is stored as {"msg":"it*s"}.
                var strSql = $"insert into {NomeTabela} (url, requisicao, executado_com_sucesso, data_requisicao, hora_requisicao, metodo, retorno_requisicao)\r\n" +
                             $"                                values (\r\n" +
                             $"                                '{response.RequestMessage.RequestUri.AbsoluteUri.Replace("\\", "\\\\").Replace("'", "''")}',\r\n" +
                             $"                                '{json?.Replace("\\", "\\\\").Replace("'", "''")}',\r\n" +
                             $"                                {(response.IsSuccessStatusCode ? 1 : 0)},\r\n" +
                             $"                                '{Helper.FormataData(DateTime.Now, 0)}' ,\r\n" +
                             $"                                '{Helper.FormataData(DateTime.Now, 2)}' ,\r\n" +
                             $"                                '{response.RequestMessage.Method.Method}',\r\n" +
                             $"                                '{response.Content.ReadAsStringAsync().Result.Replace("\\", "\\\\").Replace("'", "*").Replace('\n', ' ')}'\r\n" +
                             $"                                );";
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(strSql, conn, false, -1);
                    
                    // Runs after every insert. Dates are compared as whole days, so a row dated 15
                    // days before today is kept and one dated 16 days before today is deleted.
                    strSql = "DELETE FROM logs_integracao_vipcommerce_api WHERE data_requisicao < DATE_SUB(CURDATE(), INTERVAL 15 DAY)";
                    DBHelper.ExecutaInstrucaoSQL(strSql, conn, false, -1);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        
        /// <summary>
        /// The column names must match the insert in EscreverLogRequisicao. The URL column holds up
        /// to 255 characters, and the storage engine comes from Ini.Engine.
        /// </summary>
        private static void CriarTabelaLogIntegracao()
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL($"CREATE TABLE {NomeTabela} " +
                                             " (id INT AUTO_INCREMENT PRIMARY KEY, " +
                                             " url VARCHAR(255) NOT NULL DEFAULT ''," +
                                             " requisicao LONGTEXT, " +
                                             " metodo VARCHAR(100) NOT NULL DEFAULT ''," +
                                             " executado_com_sucesso INT(1) NOT NULL DEFAULT 0, " +
                                             " data_requisicao DATE NULL DEFAULT NULL, " +
                                             " hora_requisicao TIME NULL DEFAULT NULL, " +
                                             " retorno_requisicao longtext) " +
                                             "ENGINE = " + Ini.Engine);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
