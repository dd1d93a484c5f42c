/*
 * Manages scheduled SQL tasks kept in the monitor_tarefas table and the reporting of their
 * results. Inserir stores a task received as JSON, encrypting its command, API address and return
 * fields. PendentesDeExecucao loads due tasks with those values decrypted, and ExecutarComando
 * runs each one: it validates the text, takes the marker-driven mixed path or the read or update
 * path, and AtualizaProcesso writes the encrypted result or error and the next run date back to
 * the row. PendentesDeRetorno then loads successful runs not yet delivered, and TransmitirResposta
 * posts each one and records whether delivery worked. The private CamposRetorno list is filled by
 * PendentesDeExecucao and read by RecuperaInformacao to pick the columns of each result row.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Data;
using LinearMonitorCommons.Model;
using System.Reflection;
using EvneNex.DB;
using System.Text;
using LinearMonitorCommons;

namespace MideZo.Core.Model
{
    /// <summary>
    /// Only members marked DataMember are bound from JSON, so MsgRetorno and CamposRetorno never
    /// come from the incoming task payload.
    /// </summary>
    [DataContract()]
    public class Tarefa
    {
        #region Variáveis

        /// <summary>
        /// Column names read from every result row; it stays empty unless PendentesDeExecucao fills
        /// it, and an empty list gives rows with no fields.
        /// </summary>
        private List<Campo> CamposRetorno = new List<Campo>();

        #endregion

        #region Propriedades

        [DataMember(Name = "id")]
        public long IdTarefa { get; set; }

        [DataMember(Name = "command")]
        public string Comando { get; set; }

        [DataMember(Name = "api_uri")]
        public string API { get; set; }        

        /// <summary>
        /// Private but still bound by the data contract serializer; Inserir stores it encrypted as
        /// campos_retorno without parsing it.
        /// </summary>
        [DataMember(Name = "return_fields")]
        private string JsonCamposRetorno { get; set; }

        [DataMember(Name = "periodicity")]
        public int Periodicidade { get; set; }

        /// <summary>
        /// Parsed with DateTime.Parse in Inserir and written as data_prox_execucao; when null, the
        /// column is set to SQL null.
        /// </summary>
        [DataMember(Name = "schedule_date")]
        private string DataAgendamento { get; set; }

        /// <summary>
        /// Used only when Periodicidade is DIARIO and the value is above zero; AtualizaProcesso
        /// then schedules the next run this many minutes ahead instead of one day ahead.
        /// </summary>
        [DataMember(Name = "periodicity_minutes")]
        public int IntervaloEmMinutos { get; set; }

        /// <summary>
        /// 1 reads rows and 2 runs changes; any other value runs nothing, yet the run is still
        /// recorded as successful with an empty message.
        /// </summary>
        [DataMember(Name = "operation")]
        public int Operacao { get; set; }

        /// <summary>
        /// Used for Operacao 2 only: 1 runs the command once, 2 treats its result set as a list of
        /// commands to run.
        /// </summary>
        [DataMember(Name = "type_of_execution")]
        public int TipoExecucao { get; set; }

        /// <summary>
        /// Filled only by PendentesDeRetorno and still encrypted as stored in msg_retorno.
        /// </summary>
        public string MsgRetorno { get; set; }

        [DataMember(Name = "updated_at")]
        public DateTime DataHoraUltimaAtualizacao { get; set; }

        [DataMember(Name = "is_active")]
        public bool Habilitado { get; set; }

        #endregion

        #region Constantes

        private const int OPERACAO_MONITORAMENTO = 1;

        private const int OPERACAO_ATUALIZACAO = 2;

        private const int EXECUCAO_SIMPLES = 1;

        private const int EXECUCAO_EM_LOTE = 2;

        /// <summary>
        /// Values of the executado column.
        /// </summary>
        private const int NAO_EXECUTADO = 0;

        private const int EXECUCAO_COM_ERRO = 1;

        private const int EXECUCAO_COM_SUCESSO = 2;

        /// <summary>
        /// Values of the retornado column; both 0 and 2 differ from 1, so pending and failed
        /// deliveries are both picked up again by PendentesDeRetorno.
        /// </summary>
        private const int RETORNO_PENDENTE = 0;

        private const int RETORNO_COM_SUCESSO = 1;

        private const int RETORNO_COM_ERRO = 2;
        #endregion

        #region Métodos

        /// <summary>
        /// Exceptions from running the command are recorded on the task row through
        /// AtualizaProcesso instead of reaching the caller.
        /// </summary>
        public void ExecutarComando()
        {
            ExecutarComando(Comando);
        }

        /// <summary>
        /// Plain substring tests on the lowercased text, so "where" anywhere is enough: "delete
        /// from t where id = 1" passes, "delete from t" fails, and any text containing "drop" or
        /// "truncate", even as part of a column name, is rejected.
        /// </summary>
        private static bool ComandoValido(string query)
        {
            query = query.ToLowerInvariant();
            if (query.Contains("drop") || query.Contains("truncate") || (query.Contains("delete") && !query.Contains("where")) || (query.Contains("update") && !query.Contains("where")))
                return false;
            return true;
        }

        private void ExecutarComando(string query)
        {
            string errorMsg = string.Empty;
            string msgRetorno = string.Empty;

            try
            {
                // The placeholder must be replaced before validation and before the marker test,
                // so both see the final text.
                query = TrataComando(query);
                if (ComandoValido(query))
                {
                    // The mixed path ignores Operacao and TipoExecucao; the marker sections decide
                    // what runs.
                    if (query.Contains("##EXECUCAO_MISTA##"))
                    {
                        msgRetorno = ExecutarInstrucaoMista(query);
                    }
                    else
                    {
                        // In update mode the two-argument ExecutarAtualizacao obtains a second
                        // connection, used only for commands generated in batch mode; this command
                        // stays bound to the connection created here.
                        using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                        {
                            using (IDbCommand command = connection.CreateCommand())
                            {
                                command.CommandText = query;
                                switch (Operacao)
                                {
                                    case OPERACAO_MONITORAMENTO:
                                        msgRetorno = RecuperaInformacao(command);
                                        break;

                                    case OPERACAO_ATUALIZACAO:
                                        msgRetorno = ExecutarAtualizacao(command, TipoExecucao);
                                        break;
                                }
                            }
                        }
                    }
                }
                else
                {
                    errorMsg = "Comando inválido";
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                errorMsg = string.Format("Erro:{0} \n StackTrace: {1}", e.Message, e.StackTrace);
            }
            finally
            {
                // Runs on every outcome; an empty errorMsg is what AtualizaProcesso treats as
                // success.
                AtualizaProcesso(errorMsg, msgRetorno);                
            }
        }

        private string TrataComando(string comando)
        {
            comando = comando.Replace("$nome_banco$", EvneNex.Repositorio.Ini.NomeBanco);
            return comando;
        }

        /// <summary>
        /// On success it marks the row executed, sets retornado to pending so PendentesDeRetorno
        /// picks it up, and stores the encrypted result. On error it sets executado to 1 and clears
        /// msg_retorno, leaving data_prox_execucao unchanged. A recurring task whose date has
        /// already passed therefore still matches PendentesDeExecucao and is retried on the next
        /// poll, while a one-time task is not retried.
        /// </summary>
        private void AtualizaProcesso(string errorMsg, string msgRetorno)
        {
            try
            {
                if(!string.IsNullOrEmpty(errorMsg))
                    errorMsg = CriptografiaHelper.Criptografar(errorMsg);

                // The result is encrypted even when it is empty.
                msgRetorno = CriptografiaHelper.Criptografar(msgRetorno);

                string query = string.Format("update monitor_tarefas set data_execucao ='{0}',", Helper.FormataData(DateTime.Now));
                if (string.IsNullOrEmpty(errorMsg))
                {
                    query += string.Format("erro_executacao = '', retornado = {0},", RETORNO_PENDENTE);
                    query += string.Format("executado = {0}, msg_retorno = '{1}'", EXECUCAO_COM_SUCESSO, msgRetorno);
                    // One-time and programmed tasks keep their date; once executado is 2 they no
                    // longer match any clause of PendentesDeExecucao.
                    if (Periodicidade != PeriodicidadeConst.EXECUCAO_UNICA && Periodicidade != PeriodicidadeConst.PROGRAMADA)
                    {
                        // Example: DIARIO with IntervaloEmMinutos 30 gives now plus 30 minutes;
                        // SEMANAL gives now plus 7 days, MENSAL now plus 30 days.
                        if (Periodicidade == PeriodicidadeConst.DIARIO && IntervaloEmMinutos > 0)
                            query += string.Format(" ,data_prox_execucao = '{0}' ", Helper.FormataData(DateTime.Now.AddMinutes(IntervaloEmMinutos), Helper.FormatoData.DataHora));
                        else
                            query += string.Format(" ,data_prox_execucao = '{0}' ", Helper.FormataData(DateTime.Now.AddDays(Periodicidade), Helper.FormatoData.DataHora));
                    }
                }
                else
                {
                    // Single quotes are removed from the error text before it is placed inside the
                    // SQL literal.
                    query += string.Format("executado = {0}, erro_executacao = '{1}', msg_retorno = ''", EXECUCAO_COM_ERRO, errorMsg.Replace("'", ""));
                }
                query += string.Format(" where id_tarefa = {0}", IdTarefa);
                BaseModel.ExecutaQuery(query);
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                TrataErro.Excecao(e);
            }
        }

        /// <summary>
        /// Builds one Registro per row, with one Campo per entry of CamposRetorno, looked up by its
        /// trimmed name. A name that is not a result column makes GetOrdinal throw, and the error
        /// is rethrown. The Campo keeps the untrimmed name.
        /// </summary>
        private string RecuperaInformacao(IDbCommand command)
        {
            string jsonRetorno = "";
            try
            {
                List<Registro> registros = new List<Registro>();
                using (IDataReader datareader = command.ExecuteReader())
                {
                    while (datareader.Read())
                    {
                        List<Campo> campos = new List<Campo>();
                        foreach (Campo campo in CamposRetorno)
                        {
                            object campoValue = datareader.GetValue(datareader.GetOrdinal(campo.Nome.Trim()));
                            
                            // Any value whose text parses as a date is rewritten in the DataHora
                            // format; everything else is kept as its ToString text, and DBNull
                            // becomes an empty string.
                            if(DateTime.TryParse(campoValue.ToString(), out DateTime dtValue))
                                campos.Add(new Campo(campo.Nome, Helper.FormataData(dtValue, Helper.FormatoData.DataHora)));
                            else
                                campos.Add(new Campo(campo.Nome, campoValue.ToString()));
                        }

                        registros.Add(new Registro(campos));
                    }

                    // The timestamp uses the fixed format yyyy-MM-dd HH:mm:ss, whatever the
                    // culture.
                    Retorno retorno = new Retorno(DBHelper.RecuperaCnpj(), registros, IdTarefa, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
                    jsonRetorno = BaseModel.ToJson(retorno);
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                // The message is kept and the original exception becomes the inner one, so
                // ExecutarComando records the same text.
                throw new Exception(e.Message, e);
            }
            return jsonRetorno;
        }

        /// <summary>
        /// Splits the command into three sections and runs them in order on one connection: cleanup
        /// as a single statement, generation in batch mode, then data collection through
        /// RecuperaInformacao. An empty section is skipped, and if there is no collection section
        /// the result is an empty string.
        /// </summary>
        private string ExecutarInstrucaoMista(string query)
        {
            string retorno = string.Empty;
            try
            {
                string selectLimpeza = "";
                string queries = "";
                string selectPrincipal = "";
                string elementoInicioExecucao = "##INICIO_EXECUCAO##";
                string elementoFimExecucao = "##FIM_EXECUCAO##";
                string elementoInicioGeracaoQueries = "##INICIO_GERACAO_QUERIES##";
                string elementoFimGeracaoQueries = "##FIM_GERACAO_QUERIES##";
                string elementoInicioColetaDados = "##INICIO_COLETA_DADOS##";
                string elementoFimColetaDados = "##FIM_COLETA_DADOS##";


                // Each section runs from just after the first start marker to the last end marker.
                // Example: for "##INICIO_EXECUCAO##delete from x where y##FIM_EXECUCAO##" the
                // start is 0 + 19 = 19, and the section is "delete from x where y". When the end
                // marker is absent, final is -1 and the section stays empty.
                int inicio = query.IndexOf(elementoInicioExecucao) + elementoInicioExecucao.Length;
                int final = query.LastIndexOf(elementoFimExecucao);
                if (inicio > -1 && final > -1)
                    selectLimpeza = query.Substring(inicio, final - inicio);

                inicio = query.IndexOf(elementoInicioGeracaoQueries) + elementoInicioGeracaoQueries.Length;
                final = query.LastIndexOf(elementoFimGeracaoQueries);
                if (inicio > -1 && final > -1)
                    queries = query.Substring(inicio, final - inicio);

                inicio = query.IndexOf(elementoInicioColetaDados) + elementoInicioColetaDados.Length;
                final = query.LastIndexOf(elementoFimColetaDados);
                if (inicio > -1 && final > -1)
                    selectPrincipal = query.Substring(inicio, final - inicio);

                // All three steps share this connection, so tables created or changed by the
                // earlier steps are visible to the later ones within the same session.
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDbCommand command = connection.CreateCommand())
                    {
                        command.CommandText = selectLimpeza;
                        command.CommandType = CommandType.Text;
                        command.Connection = connection;
                        if(!string.IsNullOrEmpty(command.CommandText))
                            ExecutarAtualizacao(command, EXECUCAO_SIMPLES, connection);
                    }
                    using (IDbCommand command = connection.CreateCommand())
                    {
                        command.CommandText = queries;
                        command.CommandType = CommandType.Text;
                        command.Connection = connection;
                        if (!string.IsNullOrEmpty(command.CommandText))
                            ExecutarAtualizacao(command, EXECUCAO_EM_LOTE, connection);

                    }
                    using (IDbCommand command = connection.CreateCommand())
                    {
                        command.CommandText = selectPrincipal;
                        command.CommandType = CommandType.Text;
                        command.Connection = connection;
                        if (!string.IsNullOrEmpty(command.CommandText))
                            retorno = RecuperaInformacao(command);
                    }
                }

            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw new Exception(e.Message, e);
            }

            return retorno;
        }

        /// <summary>
        /// The connection obtained here is disposed as soon as the three-argument overload returns.
        /// </summary>
        private string ExecutarAtualizacao(IDbCommand commandExecute, int tipoExecucao)
        {
            try
            {
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    return ExecutarAtualizacao(commandExecute, tipoExecucao, connection);

                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw new Exception(e.Message, e);
            }
        }

        /// <summary>
        /// Simple mode runs the command only if DBHelper.ExecucaoPermitida accepts its text;
        /// otherwise it is skipped without an error. Batch mode reads every column of every result
        /// row as a SQL string, so a non-string column throws. Example: two rows of one column give
        /// two commands, each run in simple mode on the given connection.
        /// </summary>
        private string ExecutarAtualizacao(IDbCommand commandExecute, int tipoExecucao, IDbConnection connection)
        {
            string jsonRetorno = "";
            List<string> comandosGerados = new List<string>();
            try
            {
                switch (tipoExecucao)
                {
                    case EXECUCAO_SIMPLES:
                        if (DBHelper.ExecucaoPermitida(commandExecute.CommandText))
                            commandExecute.ExecuteNonQuery();
                        break;

                    case EXECUCAO_EM_LOTE:
                        IDataReader reader = commandExecute.ExecuteReader();
                        while (reader.Read())
                        {
                            for (int i = 0; i < reader.FieldCount; i++)
                            {
                                comandosGerados.Add(reader.GetString(i));
                            }
                        }

                        // The reader is closed before the generated commands run, because they
                        // reuse the same connection.
                        reader.Close();
                        reader = null;

                        foreach (string comandoGerado in comandosGerados)
                        {
                            using (IDbCommand command = connection.CreateCommand())
                            {
                                command.CommandText = comandoGerado;
                                command.CommandType = CommandType.Text;
                                ExecutarAtualizacao(command, EXECUCAO_SIMPLES, connection);
                            }
                        }
                        break;
                }
                // The x_executado marker is returned in every case that does not throw, including
                // a skipped command or an unknown tipoExecucao.
                jsonRetorno = BaseModel.ToJson(new Retorno(DBHelper.RecuperaCnpj(), new Campo("x_executado", "true"), IdTarefa, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")));
            }
            catch (Exception e)
            {

                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw new Exception(e.Message, e);
            }
            return jsonRetorno;
        }

        /// <summary>
        /// Returns enabled tasks that are due to run, with the command, API address and return
        /// fields decrypted.
        /// </summary>
        public static List<Tarefa> PendentesDeExecucao()
        {
            List<Tarefa> tarefas = new List<Tarefa>();

            try
            {
                StringBuilder sql = new StringBuilder(
                    @"select t.id_tarefa,t.comando,t.campos_retorno,t.api_uri,t.estrutura,t.operacao, "
                    + " t.tipo_execucao, periodicidade, intervalo_em_minutos "
                    + " from monitor_tarefas t "
                    + " where habilitado = 1 and (");
                // Any task that has never run and is not programmed, so a new recurring task runs
                // at once, whatever its date.
                sql.Append($" (executado = {NAO_EXECUTADO} and periodicidade <> {PeriodicidadeConst.PROGRAMADA}) or ");
                // A recurring task whose next date has passed, whatever its executado value.
                sql.Append($" (periodicidade not in ({PeriodicidadeConst.EXECUCAO_UNICA},{PeriodicidadeConst.PROGRAMADA}) and data_prox_execucao <= Now()) or ");
                // A programmed task runs once, only after its scheduled date.
                sql.Append($" (executado = {NAO_EXECUTADO} and periodicidade = {PeriodicidadeConst.PROGRAMADA} and data_prox_execucao <= Now())) ");
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dataReader = DBHelper.RecuperaReader(sql.ToString(), connection))
                    {
                        while (dataReader.Read())
                        {
                            // Doubled single quotes are turned back into single quotes before
                            // decryption.
                            string comando = dataReader.GetString(dataReader.GetOrdinal("comando"));

                            Tarefa tarefa = new Tarefa
                            {
                                IdTarefa = DBHelper.RecuperaCampoReader(dataReader, "id_tarefa"),
                                Comando = CriptografiaHelper.Descriptografar(comando.Replace("''", "'")),
                                API = CriptografiaHelper.Descriptografar(dataReader.GetString(dataReader.GetOrdinal("api_uri"))),
                                Operacao = DBHelper.RecuperaCampoReader(dataReader, "operacao"),
                                TipoExecucao = DBHelper.RecuperaCampoReader(dataReader, "tipo_execucao"),
                                Periodicidade = DBHelper.RecuperaCampoReader(dataReader, "periodicidade"),
                                IntervaloEmMinutos = DBHelper.RecuperaCampoReader(dataReader, "intervalo_em_minutos")
                            };

                            // A blank value becomes an empty JSON array, so CamposRetorno is an
                            // empty list rather than null.
                            string camposRetorno = CriptografiaHelper.Descriptografar(dataReader.GetString(dataReader.GetOrdinal("campos_retorno")));
                            if ((string.IsNullOrWhiteSpace(camposRetorno)))
                                camposRetorno = "[]";

                            tarefa.CamposRetorno = BaseModel.DeserializeJSon<List<Campo>>(camposRetorno);

                            tarefas.Add(tarefa);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw new Exception(e.Message, e);
            }

            return tarefas;
        }

        /// <summary>
        /// Returns the latest data_hora_ultima_atualizacao as Unix seconds, or 0 when there are no
        /// rows or every value is null.
        /// </summary>
        public static long RecuperaDataHoraUltimaAtualizacao()
        {
            try
            {
                string sql = "select max(data_hora_ultima_atualizacao) as data_hora from monitor_tarefas";
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dataReader = DBHelper.RecuperaReader(sql, connection))
                    {
                        if (dataReader.Read())
                        {
                            if (dataReader.IsDBNull(0))
                                return 0;

                            // A DateTime of unspecified kind is treated as local time by
                            // DateTimeOffset, so the machine's offset affects the result.
                            return (new DateTimeOffset(dataReader.GetDateTime(0))).ToUnixTimeSeconds();
                        }
                        else
                            return 0;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns successful runs whose delivery has not succeeded yet, which covers both pending
        /// and failed ones. The message and API address are kept encrypted for TransmitirResposta.
        /// </summary>
        public static List<Tarefa> PendentesDeRetorno()
        {
            List<Tarefa> tarefas = new List<Tarefa>();

            try
            {
                string sql = "select msg_retorno,id_tarefa,api_uri from monitor_tarefas t where habilitado = 1 and executado = " + EXECUCAO_COM_SUCESSO.ToString() + " and retornado <> " + RETORNO_COM_SUCESSO.ToString();

                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dataReader = DBHelper.RecuperaReader(sql, connection))
                    {
                        while (dataReader.Read())
                        {
                            Tarefa tarefa = new Tarefa()
                            {
                                IdTarefa = dataReader.GetInt32(dataReader.GetOrdinal("id_tarefa")),
                                MsgRetorno = dataReader.GetString(dataReader.GetOrdinal("msg_retorno")),
                                API = dataReader.GetString(dataReader.GetOrdinal("api_uri"))
                            };

                            tarefas.Add(tarefa);
                        }
                    }
                }

                return tarefas;
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw new Exception(e.Message, e);
            }
        }

        /// <summary>
        /// Replaces any row with the same id through a delete followed by an insert. The command,
        /// API address and return fields are stored encrypted.
        /// </summary>
        public void Inserir()
        {
            try
            {
                BaseModel.ExecutaQuery($"delete from monitor_tarefas where id_tarefa = {IdTarefa}");

                string sql = "insert into monitor_tarefas (id_tarefa,comando,api_uri,campos_retorno,operacao,tipo_execucao,periodicidade,data_prox_execucao, intervalo_em_minutos, habilitado, data_hora_ultima_atualizacao) " +
                "values ({0},'{1}','{2}','{3}',{4},{5},{6},{7}, {8}, {9}, '{10}')";

                // The literal null goes into the SQL unquoted; a date is written quoted in
                // yyyy-MM-dd HH:mm:ss.
                string dataAgendamento = "null";
                if (DataAgendamento != null)
                {
                    DateTime dtAgendamento = DateTime.Parse(DataAgendamento);
                    dataAgendamento = $@"'{dtAgendamento.ToString("yyyy-MM-dd HH:mm:ss")}'";
                }

                // Habilitado is written as the .NET text of a bool, True or False.
                sql = string.Format(sql, IdTarefa, CriptografiaHelper.Criptografar(Comando), CriptografiaHelper.Criptografar(API), CriptografiaHelper.Criptografar(JsonCamposRetorno),
            Operacao, TipoExecucao, Periodicidade, dataAgendamento, IntervaloEmMinutos, Habilitado, Helper.FormataData(DataHoraUltimaAtualizacao, Helper.FormatoData.DataHora));

                BaseModel.ExecutaQuery(sql);
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        /// <summary>
        /// Decrypts the stored address and message, posts them, and marks the row delivered.
        /// </summary>
        public static void TransmitirResposta(long idTarefa, string api, string msg)
        {
            try
            {
                api = CriptografiaHelper.Descriptografar(api);
                msg = CriptografiaHelper.Descriptografar(msg);
                MideZo.Core.Modules.Tarefas.HttpRequest.Post(api, msg);
                TransmitidoComSucesso(idTarefa);
            }
            catch (Exception e)
            {
                // Any failure, including one while marking the row delivered, is recorded with
                // retornado 2, so the row comes back from PendentesDeRetorno on a later pass.
                ErroTransmissao(idTarefa, e);
            }
        }

        public static void TransmitidoComSucesso(long idTarefa)
        {
            try
            {
                // Clears any error left by an earlier failed delivery.
                string sql = string.Format("update monitor_tarefas set erro_retorno = null, retornado = {0} where id_tarefa = {1}", RETORNO_COM_SUCESSO, idTarefa);
                BaseModel.ExecutaQuery(sql);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void ErroTransmissao(long idTarefa, Exception ex)
        {
            try
            {
                // The error text is encrypted, and data_retorno is set only on failure.
                string erroRetorno = CriptografiaHelper.Criptografar(string.Format("Erro:{0} \n StackTrace: {1}", ex.Message, ex.StackTrace));
                string sql = string.Format("update monitor_tarefas set retornado = {0}, erro_retorno = '{1}', data_retorno = now() where id_tarefa = {2}", RETORNO_COM_ERRO, erroRetorno, idTarefa);
                BaseModel.ExecutaQuery(sql);
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion Métodos
    }
}
