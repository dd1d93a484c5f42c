/*
 * Records each HTTP exchange with the promotion API as a row in promocao_app_sgweb_logs, and
 * deletes rows older than 15 days every time one is written. RegistrarLogEnvio builds the entry
 * from an HttpResponseMessage and a Promocao. Gravar maps the properties onto the inherited campos
 * list and saves them, and ApagarLogs then prunes the old rows.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Net.Http;

namespace MideZo.Model.SGWeb.AppPromocao
{
     public class PromocaoLog : BaseModel
    {
        public string Url { get; set; }
        public string Json { get; set; }
        public long CodigoErp { get; set; }
        public int CodigoEmpresa { get; set; }
        public string VerboHttp { get; set; }
        public int CodigoRetorno { get; set; }
        public string MensagemRetorno { get; set; }
        public bool PossuiErro { get; set; }
        public DateTime DataHoraTransacao { get; set; }

        /// <summary>
        /// Sets the table name and the auto-increment id column that the inherited save and query
        /// methods use.
        /// </summary>
        public PromocaoLog()
        {
            try
            {
                IdAutoIncrement = true;
                NomeCampoId = "id";
                NomeTabela = "promocao_app_sgweb_logs";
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
                // The field list is cleared first so that repeated calls do not accumulate
                // duplicate fields.
                campos.Clear();
                campos.Add(new Campo("id", this.Id, "Integer"));
                campos.Add(new Campo("url", this.Url, "String"));
                campos.Add(new Campo("json", this.Json, "String"));
                campos.Add(new Campo("promocao_codigo", this.CodigoErp, "Integer"));
                campos.Add(new Campo("promocao_empresa", this.CodigoEmpresa, "Integer"));
                campos.Add(new Campo("verbo_http", this.VerboHttp, "String"));
                campos.Add(new Campo("codigo_retorno", this.CodigoRetorno, "Integer"));
                campos.Add(new Campo("mensagem_retorno", this.MensagemRetorno, "String"));
                campos.Add(new Campo("possui_erro", this.PossuiErro ? 1 : 0, "Integer"));
                campos.Add(new Campo("data_requisicao", this.DataHoraTransacao.Date, "Date"));
                // TimeOfDay prints as hh:mm:ss with an optional fraction, so Substring keeps the
                // first eight characters; for example, 09:05:03.1234567 becomes "09:05:03".
                campos.Add(new Campo("hora_requisicao", this.DataHoraTransacao.TimeOfDay.ToString().Substring(0, 8), "String"));
                
                // Succeeds when Salvar reports a positive result.
                return (Salvar(this) > 0);
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// The response body is read synchronously. Single quotes become '*' and line feeds become
        /// spaces, so the stored message contains neither. Any status outside 2xx sets PossuiErro.
        /// Old rows are deleted after every write.
        /// </summary>
        public void RegistrarLogEnvio(HttpResponseMessage response, Promocao promocao)
        {
            try
            {
                PromocaoLog logRetorno = new PromocaoLog()
                {
                    Url = response.RequestMessage.RequestUri.AbsoluteUri,
                    Json = promocao.Json,
                    CodigoErp = promocao.PromocaoCodigo,
                    CodigoEmpresa = promocao.PromocaoEmpresa,
                    VerboHttp = response.RequestMessage.Method.Method,
                    MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' '),
                    CodigoRetorno = (int)response.StatusCode,
                    DataHoraTransacao = DateTime.Now,
                    PossuiErro = !response.IsSuccessStatusCode
                };
                logRetorno.Gravar();

                ApagarLogs();
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        private bool ApagarLogs()
        {
            try
            {
                // Rows whose request date is earlier than 15 days before now are deleted.
                string _sql = string.Format("delete from {0} where data_requisicao < '{1}'", this.NomeTabela, Helper.FormataData(DateTime.Now.AddDays(-15), 0));
                ExecutaQuery(_sql);

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
