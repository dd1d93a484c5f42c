/*
 * Records each HTTP exchange with the Site Mercado integration as a row in a log table, then
 * deletes rows older than 15 days. EscreverLogRequisicao first checks that the table exists and,
 * if it does not, calls CriarTabelaLogIntegracao. It then builds the insert by string
 * interpolation, passing free-text values through EscaparSql, and runs the insert and the prune on
 * one connection. Both public and private paths hand any exception to DBHelper.TrataErroLog and
 * rethrow it unchanged.
 */
using LinearMonitorCommons.Model;
using System;
using System.Data;
using System.Net.Http;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model.SiteMercado
{
    /// <summary>
    /// Classe responsável por guardar o log das requisições via
    /// HTTP para o Site Mercado.
    /// </summary>
    public static class LogHttp
    {
        /// <summary>
        /// The creation, insert and prune statements all interpolate this name, so changing it
        /// moves all three together.
        /// </summary>
        private const string NomeTabela = "integracao_sitemercado_produtointegracao_log";
        
        ///<summary>
        ///Realiza uma inserção na tabela de log http com base na request e response das requisições HTTP realizadas.
        ///</summary>
        public static void EscreverLogRequisicao(string json, HttpResponseMessage response)
        {
            try
            {
                // The table check runs on every call, so the first log written on a fresh database
                // creates the table before the insert.
                if(!BaseModel.TabelaExiste(NomeTabela))
                {
                    CriarTabelaLogIntegracao();
                }

                // The URL and method come from response.RequestMessage, and success is stored as 1
                // or 0 from IsSuccessStatusCode. The body is read synchronously through .Result,
                // with single quotes changed to * and newlines to spaces before escaping. A null
                // json comes back null from EscaparSql and is written as the empty literal ''.
                string query = $"insert into {NomeTabela} (url, requisicao, executado_com_sucesso, data_requisicao, hora_requisicao, metodo, retorno_requisicao)\r\n" + 
                                            $"                                values (\r\n" + 
                                            $"                                '{EscaparSql(response.RequestMessage.RequestUri.AbsoluteUri)}',\r\n" + 
                                            $"                                '{EscaparSql(json)}',\r\n" + 
                                            $"                                {(response.IsSuccessStatusCode ? 1 : 0)},\r\n" + 
                                            $"                                '{LinearMonitorCommons.Helper.FormataData(DateTime.Now, 0)}' ,\r\n" + 
                                            $"                                '{LinearMonitorCommons.Helper.FormataData(DateTime.Now, 2)}' ,\r\n" + 
                                            $"                                '{response.RequestMessage.Method.Method}',\r\n" + 
                                            $"                                '{EscaparSql(response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' '))}'\r\n" +
                                            $"                                );";
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The insert runs before the prune, and the new row is dated today, so the
                    // following delete never removes it.
                    DBHelper.ExecutaInstrucaoSQL(query, conn, false);
                    
                    // Rows dated more than 15 days before today's date are removed. On the 20th of
                    // a month, the 4th and earlier go and the 5th stays. Rows with a NULL
                    // data_requisicao never match the comparison and are kept.
                    query = $"DELETE FROM {NomeTabela} WHERE data_requisicao < DATE_SUB(CURDATE(), INTERVAL 15 DAY)";
                    DBHelper.ExecutaInstrucaoSQL(query, conn, false);
                }
            }
            catch (Exception ex)
            {
                // A bare throw keeps the original stack trace after the error is logged.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        ///<summary>
        ///Escapa o texto para uso dentro de um literal SQL entre aspas simples.
        ///</summary>
        private static string EscaparSql(string valor)
        {
            // Backslashes are doubled and single quotes doubled, so a'b\c becomes a''b\\c. Null
            // input returns null.
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        ///<summary>
        ///Cria a tabela de log, caso ela não exista.
        ///</summary>
        private static void CriarTabelaLogIntegracao()
        {
            try
            {
                // The column set matches the insert in EscreverLogRequisicao. The storage engine
                // comes from the Ini.Engine setting.
                string query = $"CREATE TABLE {NomeTabela} ("
                             + @"id INT AUTO_INCREMENT PRIMARY KEY,
                                url VARCHAR(255) NOT NULL DEFAULT '',
                                requisicao LONGTEXT, 
                                metodo VARCHAR(100) NOT NULL DEFAULT '',
                                executado_com_sucesso INT(1) NOT NULL DEFAULT 0,
                                data_requisicao DATE NULL DEFAULT NULL,
                                hora_requisicao TIME NULL DEFAULT NULL,
                                retorno_requisicao longtext) ENGINE = " + EvneNex.Repositorio.Ini.Engine;

                // This uses the overload without an explicit connection, unlike the insert and the
                // delete.
                DBHelper.ExecutaInstrucaoSQL(query, false);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
