/*
 * Records each HTTP exchange with the remote API in the scudra_logs_http table and prunes old
 * records. RegistrarLogEnvio copies the request URL, verb, response body and status, plus the
 * queue entity's fields, into a LogHttp and calls Gravar. Gravar lists the column values in the
 * inherited campos collection and saves them through BaseModel.Salvar. ApagarLogs deletes records
 * older than 15 days.
 */
namespace MideZo.Model.Scudra
{
    using System;
    using LinearMonitorCommons;
    using LinearMonitorCommons.Model;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using EvneNex.DB;
    using EvneNex.DTO;
    using System.Net.Http;

    public class LogHttp : BaseModel
    {
        public string Url { get; set; }
        public string Json { get; set; }
        public int Entidade { get; set; }
        public long EntidadeId { get; set; }
        public int EntidadeEmpresa { get; set; }
        public string VerboHttp { get; set; }
        public int CodigoRetorno { get; set; }
        public string MensagemRetorno { get; set; }
        public bool PossuiErro { get; set; }
        public DateTime DataHoraTransacao { get; set; }

        /// <summary>
        /// Tells BaseModel which table and id column to save to, and that the database generates
        /// the id.
        /// </summary>
        public LogHttp()
        {
            try
            {

                this.IdAutoIncrement = true;
                this.NomeCampoId = "id";
                this.NomeTabela = "scudra_logs_http";
            }
            catch
            {
                throw;
            }
        }

        public bool Gravar()
        {
            try
            {
                // campos is cleared first so that a second Gravar on the same instance does not
                // carry over the previous column list.
                campos.Clear();
                campos.Add(new Campo("id", Id, "Integer"));
                campos.Add(new Campo("url", Url, "String"));
                campos.Add(new Campo("json", Json, "String"));
                campos.Add(new Campo("entidade", Entidade, "Integer"));
                campos.Add(new Campo("entidade_id", EntidadeId, "Integer"));
                campos.Add(new Campo("entidade_empresa", EntidadeEmpresa, "Integer"));
                campos.Add(new Campo("verbo_http", VerboHttp, "String"));
                campos.Add(new Campo("codigo_retorno", CodigoRetorno, "Integer"));
                campos.Add(new Campo("mensagem_retorno", MensagemRetorno, "String"));
                campos.Add(new Campo("possui_erro", PossuiErro ? 1 : 0, "Integer"));
                // The timestamp is split into a date column and a time text column.
                campos.Add(new Campo("data_requisicao", DataHoraTransacao.Date, "Date"));
                // TimeOfDay text starts with hh:mm:ss, so 14:05:09.1234567 is cut to 14:05:09.
                campos.Add(new Campo("hora_requisicao", DataHoraTransacao.TimeOfDay.ToString().Substring(0, 8), "String"));


                // Success only when Salvar returns more than zero.
                return Salvar(this) > 0;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void RegistrarLogEnvio(HttpResponseMessage response, EntidadeIntegracao entidadeIntegracao)
        {
            try
            {
                LogHttp logHttp = new LogHttp();
                logHttp.Url = response.RequestMessage.RequestUri.AbsoluteUri;
                logHttp.Json = entidadeIntegracao.Json;
                // EntidadeId holds the entity's record code, not the queue row id.
                logHttp.EntidadeId = entidadeIntegracao.EntidadeCodigo;
                logHttp.EntidadeEmpresa = entidadeIntegracao.EntidadeEmpresa;
                logHttp.VerboHttp = response.RequestMessage.Method.Method;
                // Same clean-up as RegistrarErro: single quotes become * and newlines become
                // spaces.
                logHttp.MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ');
                logHttp.CodigoRetorno = (int)response.StatusCode;
                logHttp.DataHoraTransacao = DateTime.Now;
                logHttp.Entidade = entidadeIntegracao.Entidade;
                // Any status outside 200-299 is flagged as an error.
                logHttp.PossuiErro = !response.IsSuccessStatusCode;
                logHttp.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// For sends not tied to a queue row. It wraps the json and entity in a temporary
        /// EntidadeIntegracao, so EntidadeId and EntidadeEmpresa are logged as 0.
        /// </summary>
        public static void RegistrarLogEnvio(HttpResponseMessage response, string json, int entidade)
        {
            try
            {
                EntidadeIntegracao entidadeIntegracao = new EntidadeIntegracao()
                {
                    Json = json,
                    Entidade = entidade,
                };

                RegistrarLogEnvio(response, entidadeIntegracao);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool ApagarLogs()
        {
            try
            {
                // Records whose request date is earlier than 15 days before now are removed.
                DateTime dtInicial = DateTime.Now.AddDays(-15);
                string query = $"delete from scudra_logs_http where data_requisicao < '{Helper.FormataData(dtInicial, Helper.TipoData.DATA_AMERICANA)}'";

                BaseModel.ExecutaQuery(query);
                // Returns true whenever the delete runs; a failure surfaces as an exception
                // instead of false.
                return true;
            }
            catch(Exception)
            {
                throw;
            }
        }

    }
}
