/*
 * Stores and reads parceiros_sgweb rows that record partner payloads sent to SGWeb. RegistrarLog
 * builds a row from an HTTP response, and RegistrarErroLog builds one for a payload rejected
 * before any request. Both save it through Gravar and then purge rows older than 90 days.
 * RecuperarParceiroLog returns a stored row for a partner code. In the two Registrar methods the
 * saved row is a new ParceirosLog. The instance they are called on only supplies the table name
 * used by the purge.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;

namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    public class ParceirosLog : BaseModel
    {
        /// <summary>
        /// Sets the BaseModel metadata that Salvar and the purge rely on: the table, its id column,
        /// and an auto-increment id.
        /// </summary>
        public ParceirosLog()
        {
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = "parceiros_sgweb";
        }

        /// <summary>
        /// Column list for RecuperarParceiroLog's SELECT; every name here must match a column read
        /// in ConstruirGridEnvioVendasLogs.
        /// </summary>
        private const string camposFiltrados = "id, operacao, codigo, json, data_hora_integracao, entidade, possui_erro, mensagem_erro, data_hora_erro, http_codigo_retorno, verbo_http_erro, url";

        public Int32 Operacao { get; set; }
        public Int32 Codigo { get; set; }
        public String Json { get; set; }
        public DateTime? DataHotaIntegracao { get; set; }
        public String Entidade { get; set; }
        public Boolean PossuiErro { get; set; }
        public String MensagemErro { get; set; }
        public DateTime? DataHoraErro { get; set; }
        public Int32 HttpCodigoRetorno { get; set; }
        public String VerboHttpErro { get; set; }
        public String Url { get; set; }

        /// <summary>
        /// Rebuilds the field list on each call, so repeated saves don't pile up duplicate fields.
        /// Saves through Salvar, matching the row by id = Id. The returned Id replaces the
        /// property, and any value above zero counts as success.
        /// </summary>
        public Boolean Gravar()
        {
            try
            {
                campos.Clear();
                campos.Add(new Campo("id", Id, "Integer"));
                campos.Add(new Campo("operacao", Operacao, "Integer"));
                campos.Add(new Campo("codigo", Codigo, "Integer"));
                campos.Add(new Campo("json", Json, "String"));
                campos.Add(new Campo("data_hora_integracao", DataHotaIntegracao, "DateTime"));
                campos.Add(new Campo("entidade", Entidade, "String"));
                // The flag is stored as 1 or 0 and read back as equal to 1.
                campos.Add(new Campo("possui_erro", (PossuiErro == true ? 1 : 0), "Integer"));
                campos.Add(new Campo("mensagem_erro", MensagemErro, "String"));
                campos.Add(new Campo("http_codigo_retorno", HttpCodigoRetorno, "Integer"));
                campos.Add(new Campo("verbo_http_erro", VerboHttpErro, "String"));
                campos.Add(new Campo("url", Url, "String"));
                // A null DataHoraErro leaves data_hora_erro out of the field list instead of
                // writing a null.
                if (DataHoraErro != null)
                {
                    campos.Add(new Campo("data_hora_erro", DataHoraErro, "DateTime"));
                }

                Id = Salvar(this, $"id = {Id}");

                return Id > 0;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Logs a payload that failed validation without any request being sent. The fixed Url
        /// "Pre_Validacao", verb POST and code 400 mark this kind of row, and both timestamps are
        /// the current time. Convert.ToInt32 throws OverflowException when the partner id does not
        /// fit in Int32.
        /// </summary>
        public void RegistrarErroLog(BasePayloadCadastro parceiro, String mensagemErro)
        {
            try 
            {

                var log = new ParceirosLog
                {
                    Codigo = Convert.ToInt32(parceiro.Id),
                    Entidade = "PARCEIROS",
                    Operacao = (Int32)Acao.Salvar,
                    Json = parceiro.Json,
                    Url = "Pre_Validacao",
                    VerboHttpErro = "POST",
                    HttpCodigoRetorno = 400,
                    MensagemErro = mensagemErro,
                    PossuiErro = true,
                    DataHotaIntegracao = DateTime.Now,
                    DataHoraErro = DateTime.Now
                };

                log.Gravar();
                // Purges using this instance's NomeTabela, which the constructor set to the same
                // table.
                ApagarLogs();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Logs both successful and failed responses: PossuiErro and DataHoraErro are set only when
        /// the status is not success. pesquisa chooses between the Pesquisar and Salvar operation
        /// codes. The body is read synchronously, with single quotes turned into '*' and newlines
        /// into spaces before storing.
        /// </summary>
        public void RegistrarLog(HttpResponseMessage response, BasePayloadCadastro parceiro, Boolean pesquisa)
        {
            try
            {

                var log = new ParceirosLog();
                log.Codigo = Convert.ToInt32(parceiro.Id);
                log.Entidade = "PARCEIROS";
                log.Operacao = pesquisa == true ? (Int32)Acao.Pesquisar : (Int32)Acao.Salvar;
                log.Json = parceiro.Json;
                log.Url = response.RequestMessage.RequestUri.AbsoluteUri;
                log.VerboHttpErro = response.RequestMessage.Method.Method;
                log.HttpCodigoRetorno = (Int32)response.StatusCode;
                log.MensagemErro = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ');
                log.PossuiErro = !response.IsSuccessStatusCode;
                log.DataHotaIntegracao = DateTime.Now;
                log.DataHoraErro = null;
                if (!response.IsSuccessStatusCode)
                {
                    log.DataHoraErro = DateTime.Now;
                }

                log.Gravar();
                ApagarLogs();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// An Id of 0 returns an empty, unsaved log without querying. Otherwise LIMIT 1 with no
        /// ORDER BY yields one of the rows for that code, and null when there is none.
        /// </summary>
        public static ParceirosLog RecuperarParceiroLog(BasePayloadCadastro parceiro)
        {
            if (parceiro.Id == 0)
            {
                return new ParceirosLog();
            }
            else
            {
                String query = $"select {camposFiltrados} from parceiros_sgweb " +
              $" where codigo = {parceiro.Id}" +
              " limit 1";

                return LocalizarPorQuery(query).FirstOrDefault();
            }
        }

        /// <summary>
        /// The whole list is built before the reader and then the connection are disposed.
        /// </summary>
        private static List<ParceirosLog> LocalizarPorQuery(String query)
        {
            var log = new List<ParceirosLog>();

            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                    {
                        log = ConstruirGridEnvioVendasLogs(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return log;
        }

        // exclui os itens com mais de 90 dias
        private Boolean ApagarLogs()
        {
            try
            {
                // The cutoff is 90 days before the current moment, time of day included, formatted
                // with the US date pattern for the comparison.
                String query = $"delete from {NomeTabela}" +
                    $" where data_hora_integracao < '{Helper.FormataData(DateTime.Now.AddDays(-90), Helper.FormatoData.FormataUS)}'";

                BaseModel.ExecutaQuery(query);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Reads every remaining row of the reader. id is read as Int32 and widened to Int64.
        /// data_hora_erro is the only column checked for NULL, so a NULL in any other column
        /// throws. Errors are logged and rethrown.
        /// </summary>
        private static List<ParceirosLog> ConstruirGridEnvioVendasLogs(IDataReader reader)
        {
            try
            {
                var consulta = new List<ParceirosLog>();

                while (reader.Read())
                {
                    var newConsulta = new ParceirosLog();
                    newConsulta.Id = (Int64)reader.GetInt32(reader.GetOrdinal("id"));
                    newConsulta.Operacao = reader.GetInt32(reader.GetOrdinal("operacao"));
                    newConsulta.Codigo = reader.GetInt32(reader.GetOrdinal("codigo"));
                    newConsulta.Json = reader.GetString(reader.GetOrdinal("json"));
                    newConsulta.DataHotaIntegracao = reader.GetDateTime(reader.GetOrdinal("data_hora_integracao"));
                    newConsulta.Entidade = reader.GetString(reader.GetOrdinal("entidade"));
                    newConsulta.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1;
                    newConsulta.MensagemErro = reader.GetString(reader.GetOrdinal("mensagem_erro"));
                    newConsulta.DataHoraErro = reader.IsDBNull(reader.GetOrdinal("data_hora_erro")) ? (DateTime?)null : reader.GetDateTime(reader.GetOrdinal("data_hora_erro"));
                    newConsulta.HttpCodigoRetorno = reader.GetInt32(reader.GetOrdinal("http_codigo_retorno"));
                    newConsulta.VerboHttpErro = reader.GetString(reader.GetOrdinal("verbo_http_erro"));
                    newConsulta.Url = reader.GetString(reader.GetOrdinal("url"));

                    // The reader positioned on the current row is also handed to BaseModel's
                    // AlimentaValoresCorrentes.
                    newConsulta.AlimentaValoresCorrentes(reader);

                    consulta.Add(newConsulta);
                }

                return consulta;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }
    }
}
