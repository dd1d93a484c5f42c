/*
 * Adds up transmitted sales and cancellations per register and day from a log table, turns each
 * group into a daily-closing record and posts it as JSON to the Scanntech daily-closing endpoint.
 * PendentesPorLog drives the flow: it reads the grouped rows and calls Transmitir for each one.
 * Transmitir posts the record, stores the sent JSON in scanntech_fechamentos through
 * GravarFechamentos, and in its finally block updates scanntech_venda_logs with a sent or error
 * status for the log's date, register and store. When config.Log_Envio is 1, each attempt is also
 * written to scanntech_envios_log with the HTTP status. FechamentoTransmitido separately checks
 * whether a closing is already stored and deletes the log row if so.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using MideZo.Modules.Tarefas;
using Newtonsoft.Json;
using System;
using System.Data;
using System.IO;
using static LinearMonitorCommons.Helper;
using System.Net;
using System.Runtime.Serialization;
using MideZo;
using MideZo.Model.Scanntech;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechVendaFechamentoDiario
    {
        /// <summary>
        /// Has no DataMember attribute, so it is not part of the data contract; Transmitir places
        /// it in the request URL instead.
        /// </summary>
        public String Caixa { get; set; }
        [DataMember(Name = "fechaVentas")]
        public String DataFechamento { get; set; }

        [DataMember(Name = "montoVentaLiquida")]
        public decimal TotalLiquido { get; set; }

        [DataMember(Name = "montoCancelaciones")]
        public decimal TotalCancelamento { get; set; }

        [DataMember(Name = "cantidadMovimientos")]
        public int QuantidadeVendas { get; set; } = 0;

        [DataMember(Name = "cantidadCancelaciones")]
        public int QuantidadeCancelamentos { get; set; } = 0;

        /// <summary>
        /// Also outside the data contract; it goes into the URL and the envios log row.
        /// </summary>
        public long CodigoLocalScanntech { get; set; }

        /// <summary>
        /// Funcao para montar o objeto (retaguarda) a partir do objeto (dados scanntech) e transmitir.
        /// </summary>
        public void PendentesPorLog(ScanntechConfig config, ScanntechVendaLog log)
        {
            // If the log table is missing, the method returns quietly and nothing is sent.
            if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente(log.TabelaLogScanntech))
            {
                return;
            }
            try
            {
                // Both union branches read only transmitted coupons: non-cancelled ones count as
                // sales and cancelled ones as cancellations, and the outer query adds them per
                // register and day. For example, register 001 with 10 sales totalling 500 and 2
                // cancellations totalling 40 gives one row with 10, 500, 40 and 2. No date filter
                // is applied, so every day in the table is sent.
                string sql = "select caixa, data, coalesce(sum(qtde_vendas), 0) as qtde_vendas, coalesce(sum(total_liquido), 0) as total_liquido, " +
                            "coalesce(sum(total_cancelamento), 0) as total_cancelamento, coalesce(sum(qtde_cancelamentos), 0) as qtde_cancelamentos " +
                            "from (select f.caixa, f.data, coalesce(count(f.cupom), 0) as qtde_vendas, coalesce(sum(f.total_liquido), 0) as total_liquido, 0 as total_cancelamento, " +
                            "0 as qtde_cancelamentos from " + log.TabelaLogScanntech + " f where f.venda_transmitida = 1 and f.cancelamento = 0 group by f.data, f.caixa " +
                            "union all select f.caixa, f.data, 0 as qtde_vendas, 0 as total_liquido, coalesce(sum(total_liquido), 0) as total_cancelamento, " +
                            "coalesce(count(f.cupom), 0) as qtde_cancelamentos from " + log.TabelaLogScanntech + " f where f.venda_transmitida = 1 and f.cancelamento = 1 group by f.data, f.caixa) s group by caixa, data";

                using var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel);
                using var rd = DBHelper.RecuperaReader(sql, conexao);

                // Looked up once and shared by every row.
                long codigoLocalScanntech = Empresa.RetornaCodigoLocalScanntech(log.EmpresaCodigo);

                while (rd.Read())
                {
                    // QuantidadeVendas counts all movements, sales plus cancellations, so the
                    // example above sends 12. Cancellation and net totals go through
                    // FormataValorDecimal with 2 and 3 respectively.
                    ScanntechVendaFechamentoDiario scanntechItemRetaguarda = new ScanntechVendaFechamentoDiario
                    {
                        Caixa = rd.GetString(rd.GetOrdinal("caixa")),
                        DataFechamento = rd.GetDateTime(rd.GetOrdinal("data")).ToString("yyyy-MM-dd"),
                        QuantidadeVendas = rd.GetInt32(rd.GetOrdinal("qtde_vendas")) + rd.GetInt32(rd.GetOrdinal("qtde_cancelamentos")),
                        CodigoLocalScanntech = codigoLocalScanntech,
                        TotalCancelamento = Util.FormataValorDecimal(rd.GetDecimal(rd.GetOrdinal("total_cancelamento")), 2),
                        TotalLiquido = Util.FormataValorDecimal(rd.GetDecimal(rd.GetOrdinal("total_liquido")), 3),
                        QuantidadeCancelamentos = rd.GetInt32(rd.GetOrdinal("qtde_cancelamentos"))
                    };

                    // Each row is sent while the reader is still open. An exception from
                    // Transmitir ends the loop, so later rows are not sent.
                    scanntechItemRetaguarda.Transmitir(config, log);
                }
            }

            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Verifica se ja existe o fechamento no banco de dados, se sim retorna true
        /// </summary>
        /// <param name="id_">id do log do agendamento</param>
        public bool FechamentoTransmitido(long id_, int filial_, string data_, string caixa_, IDbConnection conexao_)
        {
            bool retorno = false;
            // Any error in the query or the delete is swallowed. If the delete fails after a
            // match, the method still returns true.
            try
            {
                // Only the existence of a matching date, branch and register matters; the selected
                // value is never read.
                using (IDataReader rdSelFechamento = DBHelper.RecuperaReader(
                    query_: "select total_liquido from scanntech_fechamentos " +
                          $"where data_fechamento = '{DBHelper.TrataCaracteresEspeciaisBD(data_)}' and filial = {filial_} and caixa = '{DBHelper.TrataCaracteresEspeciaisBD(caixa_)}'",
                    conexao_: conexao_))
                {
                    if (rdSelFechamento.Read())
                    {
                        retorno = true;
                    }
                }

                if (retorno)
                {
                    // Runs on the caller's connection and removes the log row identified by id_.
                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"delete from scanntech_venda_logs where id = {id_}", false, conexao_);
                }
            }
            catch (Exception)
            {
            }
            return retorno;
        }

        /// <summary>
        /// Funcao para executar requisicao para o Scanntech
        /// </summary>
        /// <param name="config">Configuracao do beneficio</param>
        /// <param name="log">Log de controle da transmissao</param>
        public void Transmitir(ScanntechConfig config, ScanntechVendaLog log)
        {
            // Kept outside the try so the finally block can log its status code, or 0 when no
            // response was obtained.
            HttpWebResponse res = null;
            // The update is built in pieces: the success or error status is added first, then the
            // where clause in the finally block.
            string query = $"update scanntech_venda_logs set ";
            string msgErro = "";
            string json = "";
            try
            {
                string url = ApiURL.ScanntechUrlVendaFechamentoDiario(config.CodigoEmpresa, CodigoLocalScanntech, Caixa, config);

                json = BaseModel.ToJson(this);

                res = HttpRequest.Request(
                    url,
                    json,
                    HttpRequest.ScanntechHeaders(config),
                    "POST"
                );

                // Written only after the POST succeeded, because a failure jumps to the catch
                // blocks.
                Helper.EscreverLogScanntech(url + json, "FECHAMENTOS");

                //realizar insercao do fechamento
                GravarFechamentos(
                    ConverterJsonVendaFechamentoDiario(json),
                    json,
                    this.Caixa,
                    log.EmpresaCodigo.ToString()
                );

                //não retirar esse espaço, precisa montar o update corretamente
                query += $"fechamento_diario_transmitido = {1}, msg_erro_diario = null ";
            }
            catch (WebException ex)
            {
                // With no response, for example on a connection failure, only the exception
                // message is available.
                if (ex.Response == null)
                {
                    msgErro = ex.Message;
                }
                else
                {
                    // The response body becomes the error text, falling back to the exception
                    // message when the body is empty. Assigning res lets the envios log record the
                    // server's status code.
                    var errorResponse = (HttpWebResponse)ex.Response;
                    using (Stream stream = errorResponse.GetResponseStream())
                    using (StreamReader sr = new StreamReader(stream))
                    {
                        res = errorResponse;
                        msgErro = sr.ReadToEnd();
                        if (String.IsNullOrEmpty(msgErro))
                        {
                            msgErro = ex.Message;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any other failure, including one from GravarFechamentos, records the stack trace
                // as the error text.
                msgErro = ex.StackTrace;
            }
            finally
            {
                try
                {
                    // The closing date is formatted again as yyyy-MM-dd. When no request was
                    // attempted, the JSON value may still be empty.
                    if (config.Log_Envio == 1)
                    {
                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(
                            "insert into scanntech_envios_log values (null, 0, '', " +
                            $"'{Convert.ToDateTime(this.DataFechamento).ToString("yyyy-MM-dd")}', '{DBHelper.TrataCaracteresEspeciaisBD(this.Caixa)}', {this.CodigoLocalScanntech}, " +
                            $"{2}, '{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")}', " +
                            $"'{DBHelper.TrataCaracteresEspeciaisBD(json)}', {(res != null ? (int)res.StatusCode : 0)})"
                        );
                    }
                }
                catch (Exception e)
                {
                    // If this insert fails, the exception leaves the finally block and the status
                    // update below never runs.
                    throw e;
                }
                res?.Close();


                // Status 2 marks the failure and stores the escaped message. On success, status 1
                // has already been appended.
                if (!String.IsNullOrEmpty(msgErro))
                {
                    query += $"fechamento_diario_transmitido = {2}, msg_erro_diario = '{DBHelper.TrataCaracteresEspeciaisBD(msgErro)}' ";
                }
                // The rows are matched by the log's date, not by this record's DataFechamento. The
                // store code is padded to three digits, so company 7 becomes '007'. Every log row
                // for that day, register and store gets the same status.
                query += $" where data ='{FormataData(log.Data)}' ";
                query += $" and caixa = '{DBHelper.TrataCaracteresEspeciaisBD(this.Caixa)}' and loja = '{log.EmpresaCodigo.ToString("000")}' ";

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(query);
            }
        }
        /// <summary>
        /// Funçao para converter o JSON recebido pelo webservice (já no objeto)
        /// </summary> 
        /// <param name="json_">Json a ser convertido</param>
        /// <returns>Objeto convertido</returns>
        private static ScanntechVendaFechamentoDiario ConverterJsonVendaFechamentoDiario(string json_)
        {
            return JsonConvert.DeserializeObject<ScanntechVendaFechamentoDiario>(json_);
        }

        /// <summary>
        /// Grava dados do json na tabela scanntech_fechamentos
        /// </summary>
        private static void GravarFechamentos(ScanntechVendaFechamentoDiario obj_, string json_, string caixa_, string filial_)
        {
            try
            {
                // Keeps the yyyy-MM-dd part. A string shorter than 10 characters throws, and the
                // exception is passed on to Transmitir.
                string DataFechamento = obj_.DataFechamento.Substring(0, 10);
                string Filial = filial_;
                string Caixa = DBHelper.TrataCaracteresEspeciaisBD(caixa_);
                string QuantidadeCancelamentos = obj_.QuantidadeCancelamentos.ToString();
                string QuantidadeVendas = obj_.QuantidadeVendas.ToString();
                // decimal.ToString follows the current culture, so a comma decimal separator is
                // swapped for a dot. For example, 1234,50 becomes 1234.50 in the SQL.
                string TotalCancelamento = obj_.TotalCancelamento.ToString().Replace(",", ".");
                string TotalLiquido = obj_.TotalLiquido.ToString().Replace(",", ".");
                string FechamentoJson = DBHelper.TrataCaracteresEspeciaisBD(json_);
                // REPLACE INTO removes any existing row that clashes on a unique key before
                // inserting, so resending a closing overwrites the earlier one.
                string SQL = "replace into scanntech_fechamentos ";
                SQL += "(data_fechamento, filial, caixa, quantidade_cancelamentos, quantidade_vendas, total_cancelamento, total_liquido, fechamento_json, data_hora_registro) ";
                SQL += "values ";
                SQL += $"('{DataFechamento}', {Filial}, '{Caixa}',";
                SQL += $"{QuantidadeCancelamentos}, {QuantidadeVendas}, {TotalCancelamento}, {TotalLiquido}, ";
                SQL += $"'{FechamentoJson}', now())";

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(SQL);
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }
}
