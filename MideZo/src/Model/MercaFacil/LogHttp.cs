using System;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using System.Net.Http;
using static EvneNex.Repositorio;

namespace MideZo.Model.MercaFacil
{
    /// <summary>
    /// Each HTTP call is stored as one row in mercafacil_logs_http. The table is created on first
    /// use, and rows older than 15 days are deleted after each log.
    /// </summary>
    public class LogHttp : BaseModel
    {
        /// <summary>
        /// Url de execução do serviço
        /// </summary>
        public string Url { get; set; }
        /// <summary>
        /// Configurações enviadas em formato JSON
        /// </summary>
        public string Json { get; set; }
        /// <summary>
        /// Entidade da requisição
        /// </summary>
        public int Entidade { get; set; }
        /// <summary>
        /// Verbo HTTP da requisição. Exemplo: GET, POST, PUT, DELETE, PATCH
        /// </summary>
        public string VerboHttp { get; set; }
        /// <summary>
        /// Código de retorno da requisição
        /// </summary>
        public int CodigoRetorno { get; set; }
        /// <summary>
        /// Mensagem de retorno da requisição caso exista erro.
        /// </summary>
        public string MensagemRetorno { get; set; }
        /// <summary>
        /// Identificador de retorno com erro.
        /// </summary>
        public bool PossuiErro { get; set; }
        /// <summary>
        /// Data e hora da transação de envio/retorno da requisição.
        /// </summary>
        public DateTime DataHoraTransacao { get; set; }
        /// <summary>
        /// Enums das entidades de integração
        /// </summary>
        public enum IntegracaoMercaFacil
        {
            /// <summary>
            /// These numbers are stored in the entidade column. Renumbering would mislabel rows
            /// already written.
            /// </summary>
            Produto = 1,
            Operador = 2,
            VendaRealizada = 3,
            VendaCancelada = 4,
            VendaRealizadaLote = 5
        }

        public LogHttp()
        {
            try
            {
                // The database generates id.
                IdAutoIncrement = true;
                NomeCampoId = "id";
                NomeTabela = "mercafacil_logs_http";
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
                campos.Clear();
                campos.Add(new Campo("id", Id, "Integer"));
                campos.Add(new Campo("url", Url, "String"));
                campos.Add(new Campo("json", Json, "String"));
                campos.Add(new Campo("entidade", Entidade, "Integer"));
                campos.Add(new Campo("verbo_http", VerboHttp, "String"));
                campos.Add(new Campo("codigo_retorno", CodigoRetorno, "Integer"));
                campos.Add(new Campo("mensagem_retorno", MensagemRetorno, "String"));
                campos.Add(new Campo("possui_erro", PossuiErro ? 1 : 0, "Integer"));
                campos.Add(new Campo("data_requisicao", DataHoraTransacao.Date, "Date"));
                // TimeOfDay text is cut to hh:mm:ss. For example, 14:05:09.1234567 is stored as
                // 14:05:09.
                campos.Add(new Campo("hora_requisicao", DataHoraTransacao.TimeOfDay.ToString().Substring(0, 8), "String"));
                // Returns true only when Salvar reports more than zero.
                return Salvar(this) > 0;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Regsitra log do envio
        /// </summary>
        /// <param name="response">Retorno da requisição da integração</param>
        /// <param name="json">Json enviado para requisição da integração</param>
        /// <param name="integracaoMercaFacil">Identifica o tipo de integração</param>
        public static void RegistrarLogEnvio(HttpResponseMessage response, String json, LogHttp.IntegracaoMercaFacil integracaoMercaFacil)
        {
            try
            {
                if (!DBHelper.TabelaExistente("mercafacil_logs_http"))
                {
                    CriarTabelaLogIntegracao();
                }

                new LogHttp
                {
                    Url = response.RequestMessage.RequestUri.AbsoluteUri,
                    Json = json,
                    VerboHttp = response.RequestMessage.Method.Method,
                    MensagemRetorno = response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' '),
                    CodigoRetorno = (int)response.StatusCode,
                    DataHoraTransacao = DateTime.Now,
                    Entidade = (int)integracaoMercaFacil,
                    PossuiErro = !response.IsSuccessStatusCode
                }.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // Runs in finally, so old rows are purged even when writing this log fails.
                ApagarLogs();
            }           
        }

        /// <summary>
        /// Apaga logs antigos
        /// </summary>
        public static Boolean ApagarLogs()
        {
            try
            {
                // Keeps 15 days. For example, run on the 20th, it removes rows dated before the
                // 5th. Only data_requisicao is compared, so the time of day is ignored.
                DBHelper.ExecutaInstrucaoSQL($"delete from mercafacil_logs_http where data_requisicao < '{LinearMonitorCommons.Helper.FormataData(DateTime.Now.AddDays(-15))}'");
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }


        private static void CriarTabelaLogIntegracao()
        {
            try
            {
                // In int(1) the 1 is only a display width, so codigo_retorno still holds values
                // like 404. The storage engine comes from Ini.Engine.
                DBHelper.ExecutaInstrucaoSQL($"create table mercafacil_logs_http (id INT AUTO_INCREMENT PRIMARY KEY, url VARCHAR(255) NOT NULL DEFAULT '', json LONGTEXT, entidade int(1) not null default 0,  verbo_http VARCHAR(100) NOT NULL DEFAULT '', possui_erro INT(1) NOT NULL DEFAULT 0, data_requisicao DATE NULL DEFAULT NULL, hora_requisicao TIME NULL DEFAULT NULL, codigo_retorno int(1) not null default 0, mensagem_retorno longtext) ENGINE = {Ini.Engine}");
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
