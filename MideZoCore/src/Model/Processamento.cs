/*
 * Keeps scheduled background jobs as rows of the monitor_processamentos table and maps each row to
 * a Processamento object. Static readers build objects through BuildProcessamento from a shared
 * column list, and RecuperarProcessamentosPendentes picks the rows that are due for one execution
 * mode. Run state lives in the running column: SetarEmExecucao sets it to 1, Atualiza and
 * RegistraFalha set it back to 0, and the pending query skips rows where it is 1. Registration
 * goes the other way: Criar builds an object from a BaseProcessamento with its class name
 * encrypted, Salvar writes it, and Existe checks ids against a static list loaded once.
 */
namespace MideZo.Core.Model
{

    #region Usings

    using MideZo.Core.Modules.Processamentos;
    using LinearMonitorCommons;
    using LinearMonitorCommons.Model;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using EvneNex.DB;
    using EvneNex.Data;

    #endregion

  
    /// <summary>
    /// Classe que manipula processamentos
    /// </summary>
    public class Processamento
    {
        private const int PeriodicidadeEmSegundos = 0;

        /// <summary>
        /// BuildProcessamento reads columns by name, so each column it reads must be in this list.
        /// intervalo_erro and continuo are not selected, so SegundosIntervaloErro and Continuo keep
        /// their defaults on objects loaded from the table and are only filled by Criar.
        /// </summary>
        private const string CamposSelect = "p.id_processamento, p.referencia_classe,p.periodicidade, p.intervalo, p.descricao, p.data_proxima_execucao, p.habilitado, p.msg, p.data_hora_erro, p.data_hora_ultima_execucao, p.hora_prevista_execucao, p.configuravel, p.execucao_imediata, p.possui_erro, p.running, p.executa_em_paralelo";

        /// <summary>
        /// Ids of the processings kept in this assembly, and of the update download (AtualizaSistema).
        /// </summary>
        public enum Lista
        {
            EnvioDeMonitoramentos = 5,
            RenovacaoLicenca = 27,
            DownloadAtualizacaoLMonitor = 43
        }

        public const int PROCESSAMENTO_SCANNTECH_PRODUTOS = 19;
        public const int PROCESSAMENTO_SCANNTECH_PROMOCOES = 20;
        public const int PROCESSAMENTO_SCANNTECH_VENDAS = 21;
        public const int PROCESSAMENTO_SCANNTECH_FECHAMENTOS = 22;
        public const int PROCESSAMENTO_SCANNTECH_STOCK = 115;

        #region Construtores

        #region Construtor Padrao

        /// <summary>
        /// Construtor padrao da classe
        /// </summary>
        public Processamento()
        {

        }

        /// <summary>
        /// Static cache of the ids found in the table, filled by CarregaProcessamentos on first
        /// use. Nothing in this class reloads it, so rows written later by Salvar or removed by
        /// Excluir are not reflected in Existe(int).
        /// </summary>
        static List<Processamento> _listaProcessamentos;
        /// <summary>
        /// The numeric values are compared directly with the executa_em_paralelo column in
        /// RecuperarProcessamentosPendentes, so Sequencial selects rows holding 0 and Paralelo
        /// selects rows holding 1.
        /// </summary>
        public enum TipoProcessamento
        {
            Sequencial = 0,
            Paralelo = 1
        }

        /// <summary>
        /// Loads only the id column, because Existe needs nothing else. Once the list exists, the
        /// method returns at once.
        /// </summary>
        static void CarregaProcessamentos()
        {
            if (_listaProcessamentos != null)
                return;

            // The list is assigned before the query runs. If the connection or the reader throws,
            // it stays empty or partly filled, and later calls return early without querying
            // again.
            _listaProcessamentos = new List<Processamento>();

            string sql = "select id_processamento from monitor_processamentos order by id_processamento";
            using (IDbConnection conn = DBHelper.ConexaoBD())
            {
                using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                {
                    while ((reader.Read()))
                    {
                        Processamento processamento = new Processamento();


                        processamento.IdProcessamento = reader.GetInt32(reader.GetOrdinal("id_processamento"));

                        _listaProcessamentos.Add(processamento);
                    }
                }
            }
        }
        #endregion


        #region Construtor Definido
        /// <summary>
        /// Cosntrutor estruturado da classe
        /// </summary>
        /// <param name="idProcessamento">id do processamento</param>
        public Processamento(int idProcessamento)

        {
            try
            {
                this.IdProcessamento = idProcessamento;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }
        #endregion
        #endregion

        #region Propriedades

        /// <summary>
        /// Propriedade chave do objeto
        /// </summary>
        public int IdProcessamento { get; set; }

        /// <summary>
        /// Indica a periodicidade de execução deste processamento
        /// </summary>
        public Periodicidade Periodicidade { get; set; }

        /// <summary>
        /// Hora em que este processamento deverá ser executado (Processamento Diário)
        /// </summary>
        public TimeSpan HoraExecucao { get; set; }

        /// <summary>
        /// Data em que este processamento deverá ser executado
        /// </summary>
        public DateTime DataProximaExecucao { get; set; }

        /// <summary>
        /// Última data em que este processamento foi executado
        /// </summary>
        public DateTime? DataUltimaExecucao { get; set; }

        /// <summary>
        /// Data que ocorreu um erro quando foi executado este processamento
        /// </summary>
        public DateTime? DataErro { get; set; }

        /// <summary>
        /// A referencia da classe de código responsável por executar este processamento
        /// </summary>
        public string ReferenciaClasse { get; set; }

        /// <summary>
        /// Indica se este processamento está ou não em execução
        /// </summary>
        public Boolean EmExecucao { get; set; }

        /// <summary>
        /// Indica se este processamento já passou pela rotina de processamento
        /// </summary>
        public Boolean Processado { get; set; }

        /// <summary>
        /// Indica a quantidade de segundos em que este processamento ficará sem ser executado
        /// </summary>
        public int SegundosIntervalo { get; set; }

        /// <summary>
        /// Indica a quantidade de segundos em que este processamento ficará sem uma nova execução
        /// em caso de falha.
        /// </summary>
        public int SegundosIntervaloErro { get; set; }

        /// <summary>
        /// Indica a Descrição deste processamento
        /// </summary>
        public string Descricao { get; set; }

        /// <summary>
        /// Indica se este processamento está habilitado ou não
        /// </summary>
        public Boolean Habilitado { get; set; }

        /// <summary>
        /// Indica a mensagem que ocorreu um erro quando foi executado este processamento
        /// </summary>
        public string MensagemErro { get; set; }

        /// <summary>
        /// Indica se este processamento está ou não configurável
        /// </summary>
        public Boolean Configuravel { get; set; }

        /// <summary>
        /// Indica se este processamento possui erros
        /// </summary>
        public bool PossuiErro { get; set; }

        /// <summary>
        /// Indica se este processamento é executado continuamente
        /// </summary>
        public bool Continuo { get; set; }

        /// <summary>
        /// Retorna a referencia do grupo
        /// </summary>
        public List<LinearMonitorCommons.Model.GrupoProcessamento> Grupos { get; set; }

        /// <summary>
        /// Indica se necessário dependencia do DorvaTro para realizar o processamento
        /// </summary>
        public bool DependenciaDorvaTro { get; set; }

        /// <summary>
        /// Indica a versão mínima de dependencia do DorvaTro
        /// </summary>
        public int? VersaoDorvaTro { get; set; }
        /// <summary>
        /// Indica se este processamento é executado em paralelo
        /// </summary>
        public bool ExecutaEmParalelo { get; set; }

        /// <summary>
        /// Execução imediata, quando o campo estiver como 1, a execucao do processamento será sempre imediata, enquanto estiver 0 retornará ao funcionamento normal
        /// </summary>
        public bool ExecucaoImediata { get; set; }

        #endregion
        /// <summary>
        /// verifica na tabela se o processamento está em execucao
        /// </summary>
        public void AtualizarStatusEmExecucao()
        {

            try
            {
                // Reads only the running column, so other properties keep the values they were
                // loaded with.
                string queryStatusEmExecucao = string.Format("select running from monitor_processamentos where id_processamento = {0}", this.IdProcessamento);

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(queryStatusEmExecucao, conn))
                    {
                        // When no row has this id, EmExecucao keeps its previous value instead of
                        // being reset.
                        if ((reader.Read()))
                        {
                            this.EmExecucao = DBHelper.RecuperaCampoReader(reader, "running");
                        }

                    }

                }

            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Marca este processamento como em execução
        /// </summary>
        public void SetarEmExecucao()
        {
            try
            {
                // Once running is 1, RecuperarProcessamentosPendentes no longer returns this row
                // until Atualiza or RegistraFalha writes 0 back.
                string queryStatusEmExecucao = string.Format("update monitor_processamentos set running = 1 where id_processamento = {0}", this.IdProcessamento);

                BaseModel.ExecutaQuery(queryStatusEmExecucao);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Records a successful run. It clears the running flag, the immediate-execution flag and
        /// any error state in one update, and it moves the schedule forward unless the run was an
        /// immediate one.
        /// </summary>
        public void Atualiza()
        {
            try
            {
                // The next date is computed from the current system date before the statement is
                // built, so data_proxima_execucao and hora_prevista_execucao below both come from
                // the same moment.
                DateTime dataProxExecucao = this.ProximoDataExecucao();

                string sqlUpdate = "";
                sqlUpdate += " update monitor_processamentos set running = 0, execucao_imediata = 0, possui_erro = 0, data_hora_erro = null, msg = '' ";

                // ExecucaoImediata holds the value loaded when the job was picked. For an
                // immediate run, the planned next date and the last-run time are left as they
                // were, so the regular run still happens at its scheduled time. For example, a
                // daily job due tomorrow that is triggered now keeps tomorrow's date.
                if (!this.ExecucaoImediata)
                {
                    sqlUpdate += ", data_proxima_execucao = '" + LinearMonitorCommons.Helper.FormataData(dataProxExecucao, LinearMonitorCommons.Helper.FormatoData.DataHoraSql) + "'";
                    sqlUpdate += ", data_hora_ultima_execucao = '" + LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema(), LinearMonitorCommons.Helper.FormatoData.DataHoraMilessegundosSql) + "'";

                    // Only jobs that repeat every few seconds move their time of day. The pending
                    // query combines data_proxima_execucao with hora_prevista_execucao, so for the
                    // other periodicities the stored time of day stays fixed. Example:
                    // SegundosIntervalo 300 at 10:00:00 gives a date and hour of 10:05:00.
                    if (this.Periodicidade == Periodicidade.Segundos)
                    {
                        sqlUpdate += ", hora_prevista_execucao = '" + LinearMonitorCommons.Helper.FormataData(dataProxExecucao, LinearMonitorCommons.Helper.FormatoData.HoraSql) + "'";
                    }
                }
                

                sqlUpdate += string.Format(" where id_processamento = {0}", this.IdProcessamento);

                BaseModel.ExecutaQuery(sqlUpdate);
            }

            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                System.GC.Collect();
            }
        }

        /// <summary>
        /// Changes only the planned time of day and the enabled flag. Periodicity, interval, next
        /// date, and running or error state are left untouched.
        /// </summary>
        public void AtualizarProcessamento(DateTime hora, bool habilitado)
        {
            try
            {
                string sqlUpdate = "update monitor_processamentos";
                sqlUpdate += string.Format(" set hora_prevista_execucao = '{0}', habilitado = {1}", LinearMonitorCommons.Helper.FormataData(hora, LinearMonitorCommons.Helper.FormatoData.HoraSql), habilitado ? 1 : 0);
                sqlUpdate += string.Format(" where id_processamento = {0}", this.IdProcessamento);

                BaseModel.ExecutaQuery(sqlUpdate);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Rewrites the whole schedule from the caller's values. hora_prevista_execucao takes only
        /// the time part of horaProximaExecucao, and data_proxima_execucao takes the full date and
        /// time of dataProximaExecucao. Running and error state are not changed.
        /// </summary>
        public void AtualizarProcessamento(Periodicidade periodicidade, int intervalo, DateTime dataProximaExecucao, DateTime horaProximaExecucao, bool habilitado)
        {
            try
            {
                string sqlUpdate = "update monitor_processamentos";

                sqlUpdate += " set hora_prevista_execucao = '" + LinearMonitorCommons.Helper.FormataData(horaProximaExecucao, LinearMonitorCommons.Helper.FormatoData.HoraSql) + "'";
                sqlUpdate +=string.Format(", habilitado = {0}", (habilitado ? 1 : 0));
                sqlUpdate += string.Format(", periodicidade = {0}", (Int32)periodicidade);
                sqlUpdate += string.Format(", intervalo = {0}", intervalo);
                sqlUpdate += ", data_proxima_execucao = '" + LinearMonitorCommons.Helper.FormataData(dataProximaExecucao, LinearMonitorCommons.Helper.FormatoData.DataHoraSql) + "'";

                sqlUpdate += string.Format(" where id_processamento = {0}", this.IdProcessamento);

                BaseModel.ExecutaQuery(sqlUpdate);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Records a failed run. A null exception writes nothing.
        /// </summary>
        public void RegistraFalha(Exception exception)
        {
            if(exception == null)
                return;

            try
            {
                // An exception whose HResult equals Helper.PidExistente leaves the row exactly as
                // it is, including the running flag.
                if (exception.HResult == LinearMonitorCommons.Helper.PidExistente)
                {
                    return;
                }
                string trecho;
                string sql;

                // An exception with the unconfigured-parameter HResult is not stored as an error.
                // possui_erro is cleared, the message is kept, and the schedule advances as in
                // Atualiza, so the job waits its normal interval instead of the error retry
                // interval. execucao_imediata is not cleared on this path.
                if (exception.HResult == LinearMonitorCommons.Helper.NumeroErroParametroDesconfigurado)
                {
                    DateTime dataProxExecucao = this.ProximoDataExecucao();

                    sql = "possui_erro = 0, data_hora_erro = null, msg = '" + DBHelper.TrataCaracteresEspeciaisBD(exception.Message) + "', data_proxima_execucao = '" + LinearMonitorCommons.Helper.FormataData(dataProxExecucao, LinearMonitorCommons.Helper.FormatoData.DataHoraSql) + "' ";
                    sql += ", data_hora_ultima_execucao = '" + LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema(), LinearMonitorCommons.Helper.FormatoData.DataHoraMilessegundosSql) + "'";
                    if (this.Periodicidade == Periodicidade.Segundos)
                    {
                        sql += ", hora_prevista_execucao = '" + LinearMonitorCommons.Helper.FormataData(dataProxExecucao, LinearMonitorCommons.Helper.FormatoData.HoraSql) + "'";
                    }
                }
                else
                {

                    // Any other exception stores its escaped message and stack trace, sets
                    // possui_erro and stamps data_hora_erro with the current time. The pending
                    // query then retries the row once intervalo_erro seconds have passed. For
                    // example, an error at 10:00:00 with intervalo_erro 60 makes the row eligible
                    // from 10:01:00.
                    trecho = DBHelper.TrataCaracteresEspeciaisBD(exception.Message) + "\n" + DBHelper.TrataCaracteresEspeciaisBD(exception.StackTrace);

                    sql = "possui_erro = 1, msg = '" + trecho + "', data_hora_erro='" + LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema(), LinearMonitorCommons.Helper.FormatoData.DataHoraMilessegundosSql) + "'";
                }

                var sqlUpdate = "";
                // Both branches release the running flag, so a failed job can be picked again.
                sqlUpdate += " update monitor_processamentos set running = 0, " + sql + " ";

                sqlUpdate += string.Format(" where id_processamento = {0}", this.IdProcessamento);

                BaseModel.ExecutaQuery(sqlUpdate);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                LinearMonitorCommons.TrataErro.Excecao(ex);
            }

        }

        /// <summary>
        /// Retorna a data em que este processamento será processamento novamente
        /// </summary>
        public DateTime ProximoDataExecucao()
        {
            // Seconds periodicity adds SegundosIntervalo seconds to the system date. Every other
            // periodicity uses the enum's numeric value as a day count, so a member whose value is
            // 7 gives the same time of day seven days later.
            try
            {
                DateTime dataSistema = LinearMonitorCommons.Helper.DataSistema();

                if (Periodicidade == Periodicidade.Segundos)
                {
                    return dataSistema.AddSeconds(SegundosIntervalo);
                }
                else
                {
                    return dataSistema.AddDays((int)Periodicidade);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns the enabled jobs that are due, not running and of the requested execution mode,
        /// ordered by id.
        /// </summary>
        public static List<Processamento> RecuperarProcessamentosPendentes(TipoProcessamento tipoProcessamento)
        {
            string sql = string.Empty;
            try
            {
                List<Processamento> lista = new List<Processamento>();

                // While a backup is running, an empty list is returned and the database is not
                // queried.
                if (LinearMonitorCommons.Helper.BackupEmExecucao())
                    return lista;

                sql = "select " + CamposSelect;
                sql += " from monitor_processamentos p ";
                sql += " where habilitado = 1 ";
                // Jobs that depend on DorvaTro are returned only when versao_minima_dorvatro is
                // strictly below the installed version with its dots removed, so "1.2.3" is
                // compared as 123.
                sql += " and if (possui_dependencia_dorvatro = 1, versao_minima_dorvatro < " + LinearMonitorCommons.Helper.RecuperaDescricao("versao", "versao_completa").Replace(".", "") + ", true = true)";
                // A row qualifies through any one of these branches: its next date is null, or its
                // date combined with its planned hour has been reached, with no error; its error
                // retry interval has elapsed; it is continuous with no error; or it is flagged for
                // immediate execution with no error. The current time is formatted by Helper, not
                // taken from the database clock.
                sql += " and (((isnull(data_proxima_execucao) or concat(data_proxima_execucao,' ',hora_prevista_execucao) <= '" + LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.FormatType.DateTime) + "') and possui_erro = 0 )";
                sql += " or (DATE_ADD(data_hora_erro, INTERVAL intervalo_erro second) <= '" + LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.FormatType.DateTime) + "' and possui_erro = 1) or (continuo = 1 and possui_erro = 0) or (execucao_imediata = 1 and possui_erro = 0))";
                sql += string.Format(" and running <> 1 and executa_em_paralelo = {0}", (int)tipoProcessamento);
                sql += " order by id_processamento";
                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conn))
                    {
                        while ((reader.Read()))
                        {
                            Processamento processamento = BuildProcessamento(reader);
                            lista.Add(processamento);
                        }
                    }
                }
                return lista;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                // The full SQL text is written to the log before rethrowing, so a malformed query
                // can be inspected.
                LinearMonitorCommons.TrataErro.EscreverLog("Query: " + sql + "\nErro" + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// The default of -1 means no filter, and every row is returned. Any other id returns a
        /// list with that row, or an empty list when it does not exist.
        /// </summary>
        public static List<Processamento> RecuperarProcessamentos(int idProcessamento_ = -1)
        {
            try
            {
                List<Processamento> lista = new List<Processamento>();

                System.Text.StringBuilder sqlSelect = new System.Text.StringBuilder("select " + CamposSelect + " from monitor_processamentos p ");

                // The constant true condition lets the optional id filter be appended with "and"
                // whether or not it is used.
                sqlSelect.Append(" where 1 = 1");

                if (idProcessamento_ != -1)
                    sqlSelect.Append(string.Format(" and id_processamento = {0} ", idProcessamento_));

                sqlSelect.Append(" order by id_processamento ");

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sqlSelect.ToString(), conn))
                    {
                        while ((reader.Read()))
                        {
                            Processamento processamento = BuildProcessamento(reader);
                            lista.Add(processamento);
                        }
                    }
                }
                return lista;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// filtro is inserted as raw SQL after "where" and may refer to the aliases p and r. When
        /// it is null or whitespace, no where clause is added.
        /// </summary>
        public static List<Processamento> Todos(string filtro)
        {
            try
            {
                List<Processamento> lista = new List<Processamento>();

                string sqlSelect = "select p.id_processamento, p.referencia_classe,p.periodicidade, p.intervalo, p.descricao, p.data_proxima_execucao, p.habilitado, p.msg, p.data_hora_erro, p.data_hora_ultima_execucao, p.hora_prevista_execucao, p.configuravel, p.execucao_imediata, p.possui_erro, p.running, p.executa_em_paralelo ";

                sqlSelect += " from monitor_processamentos p ";
                // The inner join leaves out jobs that belong to no group. The group by below
                // collapses a job linked to several groups into a single row.
                sqlSelect += " inner join relacao_grupo_processamento_monitor_processamento r on p.id_processamento = r.id_processamento ";

                if (!string.IsNullOrWhiteSpace(filtro))
                    sqlSelect += "where " + filtro;

                sqlSelect += " group by p.id_processamento";
                
                sqlSelect += " order by p.id_processamento";

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sqlSelect, conn))
                    {
                        while ((reader.Read()))
                        {
                            Processamento processamento = BuildProcessamento(reader);
                            lista.Add(processamento);
                        }
                    }
                }
                return lista;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Sets both the date and the planned hour to the database's current time, so the job
        /// becomes due on the next pending query as long as it has no error.
        /// </summary>
        public static void AlterarDataExecucaoParaAgora(int idProcessamento)
        {
            try
            {
                string sqlDataExecucao = "update monitor_processamentos set hora_prevista_execucao = Now() ,data_proxima_execucao = Now()";

                sqlDataExecucao += string.Format(" where id_processamento = {0} ", idProcessamento);

                BaseModel.ExecutaQuery(sqlDataExecucao);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// The pending query returns a row with this flag set even when its next date is in the
        /// future, but only while possui_erro is 0. Atualiza clears the flag after the run.
        /// </summary>
        public static void ExecutarImediatamente(int idProcessamento)
        {
            try
            {
                string sqlDataExecucao = "update monitor_processamentos set execucao_imediata = 1";

                sqlDataExecucao += string.Format(" where id_processamento = {0} ", idProcessamento);

                BaseModel.ExecutaQuery(sqlDataExecucao);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Maps the columns in CamposSelect to a new object. Each failure is logged with its stack
        /// trace and then rethrown.
        /// </summary>
        private static Processamento BuildProcessamento(IDataReader reader)
        {
            Processamento processamento = new Processamento();

            try
            {
                processamento.IdProcessamento = reader.GetInt32(reader.GetOrdinal("id_processamento"));
                processamento.Periodicidade = (Periodicidade)reader.GetInt32(reader.GetOrdinal("periodicidade"));
                processamento.SegundosIntervalo = reader.GetInt32(reader.GetOrdinal("intervalo"));
                processamento.EmExecucao = DBHelper.RecuperaCampoReader(reader, "running");
                processamento.PossuiErro = DBHelper.RecuperaCampoReader(reader, "possui_erro");
                processamento.ExecucaoImediata = DBHelper.RecuperaCampoReader(reader, "execucao_imediata");
                processamento.Configuravel = DBHelper.RecuperaCampoReader(reader, "configuravel");
                processamento.Habilitado = DBHelper.RecuperaCampoReader(reader, "habilitado");
                processamento.ExecutaEmParalelo = DBHelper.RecuperaCampoReader(reader, "executa_em_paralelo");
                processamento.Descricao = reader.GetString(reader.GetOrdinal("descricao"));
                processamento.MensagemErro = reader.GetString(reader.GetOrdinal("msg"));
                // The class reference is stored encrypted, as Criar produces it, and is decrypted
                // here so that Executar receives the plain type name.
                processamento.ReferenciaClasse = CriptografiaHelper.Descriptografar(reader.GetString(reader.GetOrdinal("referencia_classe")));
                processamento.HoraExecucao = DBHelper.RecuperaCampoReader(reader, "hora_prevista_execucao");

                // When the next date is NULL, DataProximaExecucao keeps DateTime.MinValue. The two
                // nullable dates that follow stay null in the same case.
                if (!reader.IsDBNull(reader.GetOrdinal("data_proxima_execucao")))
                {
                    processamento.DataProximaExecucao = DBHelper.RecuperaCampoReader(reader, "data_proxima_execucao");
                }
                
                if (!reader.IsDBNull(reader.GetOrdinal("data_hora_ultima_execucao")))
                {
                    processamento.DataUltimaExecucao = DBHelper.RecuperaCampoReader(reader, "data_hora_ultima_execucao");
                }
                if (!reader.IsDBNull(reader.GetOrdinal("data_hora_erro")))
                {
                    processamento.DataErro = DBHelper.RecuperaCampoReader(reader, "data_hora_erro");
                }
            }

            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                LinearMonitorCommons.TrataErro.EscreverLog(ex.Message + "-" + ex.StackTrace);
                throw;
            }
            return processamento;
        }

        /// <summary>
        /// Executa o processamento na tabela de processamentos
        /// </summary>
        public void Executar()
        {
            try
            {
                // The factory resolves the decrypted class reference. When it yields no instance,
                // the method returns without running anything and without touching the row.
                BaseProcessamento instancia = FabricaProcessamento.TentarInstanciar(this.ReferenciaClasse);

                if (instancia == null)
                    return;

                instancia.Executar(this);
            }
            catch
            {
                throw;
            }
        }

       
        /// <summary>
        /// Cria um processamento com base em uma classe de código
        /// </summary>
        /// <param name="baseProcessamento"></param>
        /// <returns></returns>
        internal static Processamento Criar(BaseProcessamento baseProcessamento)
        {
            // When the type has no full name, no object is built and null is returned.
            string referenciaClasse = baseProcessamento.GetType().FullName;

            if (referenciaClasse == null)
                return null;

            // The name is encrypted so that it matches the stored form that BuildProcessamento
            // decrypts.
            referenciaClasse = CriptografiaHelper.Criptografar(referenciaClasse);

            // The id comes from the instance itself, so the code of each job class decides which
            // table row it owns. Continuo and SegundosIntervaloErro are only filled here, not when
            // a job is read from the table.
            var processamento = new Processamento
            {
                IdProcessamento = baseProcessamento.Id(),
                Descricao = baseProcessamento.Descricao(),
                Grupos = GrupoProcessamentoHelper.RetornaGrupos(baseProcessamento.Grupo()),
                
                Habilitado = baseProcessamento.Habilitado,
                Configuravel = baseProcessamento.Configuravel,
                Continuo = baseProcessamento.Continuo,
                DataProximaExecucao = baseProcessamento.PrevisaoExecucao,
                DependenciaDorvaTro = baseProcessamento.DependenciaDorvaTro,
                VersaoDorvaTro = baseProcessamento.VersaoDorvaTro,
                SegundosIntervalo = baseProcessamento.Intervalo,
                SegundosIntervaloErro = baseProcessamento.IntervaloErro,
                Periodicidade = baseProcessamento.Periodicidade,
                ReferenciaClasse = referenciaClasse,
                ExecutaEmParalelo = baseProcessamento.ExecutaEmParalelo()
            };

            return processamento;
        }

        /// <summary>
        /// Exclui o processamento, caso esteja presente no banco de dados
        /// </summary>
        /// <param name="baseProcessamento"></param>
        /// <returns></returns>
        internal static bool Excluir(BaseProcessamento baseProcessamento)
        {
            // Returns what BaseModel.ExecutaQuery reports for the delete. The id comes from the
            // instance, as in Criar.
            string queryDelete = string.Format("delete from `monitor_processamentos` where id_processamento = {0}", baseProcessamento.Id());

            return BaseModel.ExecutaQuery(queryDelete);
        }

        /// <summary>
        /// Atualiza a referencia da classe, dado o ID do processamento
        /// </summary>
        internal void AtualizaReferencia()
        {
            // Writes ReferenciaClasse as it is held. After Criar, that is the encrypted form
            // BuildProcessamento expects to decrypt.
            string query = string.Format("update monitor_processamentos set referencia_classe = '{0}' where id_processamento = {1}", this.ReferenciaClasse, this.IdProcessamento);

            BaseModel.ExecutaQuery(query);
        }

        /// <summary>
        /// Writes the job through a Map keyed on id_processamento. The error state is reset to no
        /// error with an empty message and a null error date. hora_prevista_execucao is taken from
        /// the time of day of DataProximaExecucao. running, execucao_imediata and
        /// data_hora_ultima_execucao are not part of the map.
        /// </summary>
        internal void Salvar()
        {
            Map mapEntidade = new Map();

            mapEntidade.Add("id_processamento", this.IdProcessamento, Map.TipoDadoX.int_, Map.TipoKeyX.isKey);
            mapEntidade.Add("descricao", this.Descricao,Map.TipoDadoX.string_);
            mapEntidade.Add("periodicidade", (int)this.Periodicidade,  Map.TipoDadoX.int_);
            mapEntidade.Add("hora_prevista_execucao", this.DataProximaExecucao.TimeOfDay, Map.TipoDadoX.time_);
            mapEntidade.Add("data_proxima_execucao", this.DataProximaExecucao,  Map.TipoDadoX.datetime_);
            mapEntidade.Add("referencia_classe", this.ReferenciaClasse,  Map.TipoDadoX.string_);
            mapEntidade.Add("possui_erro", false,  Map.TipoDadoX.bool_);
            mapEntidade.Add("msg", "",  Map.TipoDadoX.string_);
            mapEntidade.Add("data_hora_erro", "null", Map.TipoDadoX.null_);
            mapEntidade.Add("intervalo", this.SegundosIntervalo,  Map.TipoDadoX.int_);
            mapEntidade.Add("habilitado", this.Habilitado,  Map.TipoDadoX.bool_);
            mapEntidade.Add("intervalo_erro", this.SegundosIntervaloErro,  Map.TipoDadoX.int_);
            mapEntidade.Add("continuo", this.Continuo,  Map.TipoDadoX.bool_);
            mapEntidade.Add("configuravel", this.Configuravel, Map.TipoDadoX.bool_);
            mapEntidade.Add("executa_em_paralelo", this.ExecutaEmParalelo,  Map.TipoDadoX.bool_);

            mapEntidade.Salvar("monitor_processamentos");
        }

        /// <summary>
        /// Verifica se existe o processamento, baseado em seu ID
        /// </summary>
        /// <param name="processamento"></param>
        /// <returns></returns>
        internal static bool Existe(Processamento processamento)
        {
            // Checks only the id, using the same cached list as the overload below.
            return Existe(processamento.IdProcessamento);
        }

        /// <summary>
        /// Verifica se existe o processamento registrado no banco, baseado em seu ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        internal static bool Existe(int id)
        {
            // The first call loads the id cache. Later calls compare against that snapshot without
            // querying the table.
            CarregaProcessamentos();
            return _listaProcessamentos.Where(p => p.IdProcessamento == id).Any();
        }
    }
}
