/*
 * Represents one row of the scudra_logs integration queue and pushes it to the remote API. Static
 * readers build queue rows through RecuperaLista: either the pending set or the single row of one
 * product. Integrar picks POST, PUT or DELETE from Operacao and builds the URL from Http.BaseUrl
 * plus the entity's route. It then logs the exchange through LogHttp and returns the response. The
 * caller decides what happens to the row: ExcluirDaFila removes it after success, and
 * RegistrarErro marks it with the failure details.
 */
namespace MideZo.Model.Scudra
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Text;
    using LinearMonitorCommons;
    using LinearMonitorCommons.Model;
    using EvneNex.DB;

    public class EntidadeIntegracao
    {
        /// <summary>
        /// Table used by the instance updates. Static queries use NOME_TABELA directly, and the
        /// constructor copies that same name here.
        /// </summary>
        private readonly string nomeTabela;

        /// <summary>
        /// Values match the operacao column: 1 insert, 2 update, 3 delete.
        /// </summary>
        enum Acao
        {
            inserir = 1,
            atualizar = 2,
            excluir = 3,
        }

        enum StatusIntegracao
        {
            Sucesso = 2,
            Falha = 3
        }
        /// <summary>
        /// Columns that RecuperaLista reads by name, so every query passed to it must select all of
        /// them.
        /// </summary>
        private const string CAMPOS_SELECT = "id, entidade, entidade_codigo, entidade_empresa, json, operacao, possui_erro, mensagem_erro, data_hora_integracao, data_hora_erro";
        private const string NOME_TABELA = "scudra_logs";
        public int Id { get; set; }
        public int Operacao { get; set; }
        public int EntidadeCodigo { get; set; }
        public int EntidadeEmpresa { get; set; }
        public string Json { get; set; }
        public string DataHoraIntegracao { get; set; }
        public int Entidade { get; set; }
        public bool PossuiErro { get; set; }
        public string MensagemErro { get; set; }
        public string DataHoraErro { get; set; }

        public EntidadeIntegracao()
        {
            nomeTabela = NOME_TABELA;
        }

        /// <summary>
        /// True as soon as one entity-1 row without an error exists; limit 1 stops at the first
        /// match.
        /// </summary>
        public static bool ExistemProdutosFilaIntegracao()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader data = DBHelper.RecuperaReader($"select 1 from scudra_logs where entidade = 1 and possui_erro = 0 limit 1", conexao))
                {
                    return data.Read();
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        public static List<EntidadeIntegracao> TodasPendentes()
        {
            try
            {
                string query = $"select {CAMPOS_SELECT} from {NOME_TABELA}";
                // Rows with errors stay out unless their recorded HTTP status is listed in
                // Http.CODIGOS_FALHA_CONEXAO. Failures with 401, 408, 502, 503 or 504 are
                // therefore picked up again, while other failures are left alone.
                query += $" where (possui_erro = 0 or http_codigo_retorno in ({Http.CODIGOS_FALHA_CONEXAO}))";
                // Rows come back in ascending id order.
                query += $" order by id";

                return RecuperaLista(query);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Looks up the queue row created for one product. The id must match together with the
        /// product code, the company and entity 1, so an id belonging to another product or entity
        /// yields null rather than a wrong row.
        /// </summary>
        public static EntidadeIntegracao RecuperaPeloId(long id, long codigoProduto, long codigoEmpresa)
        {
            try
            {
                string query = $"select {CAMPOS_SELECT} from {NOME_TABELA}";
                query += $" where id = {id} and entidade_codigo={codigoProduto} and entidade_empresa={codigoEmpresa} and entidade = 1";
                query += $" order by id";

                List<EntidadeIntegracao> list = RecuperaLista(query);

                if (list.Count > 0)
                {
                    return list.First();
                }

                return null;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static List<EntidadeIntegracao> RecuperaLista(string query)
        {
            List<EntidadeIntegracao> list = new List<EntidadeIntegracao>();

            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader data = DBHelper.RecuperaReader(query, conexao))
                {
                    while (data.Read())
                    {
                        EntidadeIntegracao entidadeIntegracao = new EntidadeIntegracao();
                        entidadeIntegracao.Id = data.GetInt32(data.GetOrdinal("id"));
                        entidadeIntegracao.Entidade = data.GetInt32(data.GetOrdinal("entidade"));
                        entidadeIntegracao.EntidadeCodigo = data.GetInt32(data.GetOrdinal("entidade_codigo"));
                        entidadeIntegracao.EntidadeEmpresa = data.GetInt32(data.GetOrdinal("entidade_empresa"));
                        // json, mensagem_erro, data_hora_integracao and data_hora_erro may be
                        // NULL, and the matching properties are then left null.
                        if (!data.IsDBNull(data.GetOrdinal("json")))
                        {
                            entidadeIntegracao.Json = data.GetString(data.GetOrdinal("json"));
                        }
                        entidadeIntegracao.Operacao = data.GetInt32(data.GetOrdinal("operacao"));
                        // Any value other than 1 reads as no error.
                        entidadeIntegracao.PossuiErro = data.GetInt32(data.GetOrdinal("possui_erro")) == 1;
                        if (!data.IsDBNull(data.GetOrdinal("mensagem_erro")))
                        {
                            entidadeIntegracao.MensagemErro = data.GetString(data.GetOrdinal("mensagem_erro"));
                        }
                        if (!data.IsDBNull(data.GetOrdinal("data_hora_integracao")))
                        {
                            entidadeIntegracao.DataHoraIntegracao = data.GetString(data.GetOrdinal("data_hora_integracao"));
                        }
                        if (!data.IsDBNull(data.GetOrdinal("data_hora_erro")))
                        {
                            // data_hora_erro is read as a date and turned into text in the current
                            // culture's format, while data_hora_integracao is read directly as a
                            // string.
                            entidadeIntegracao.DataHoraErro = Convert.ToString(data.GetDateTime(data.GetOrdinal("data_hora_erro")));
                        }
                        list.Add(entidadeIntegracao);
                    }
                }

                return list;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Dispatches on Operacao. A value outside 1 to 3 throws, so rows with an unknown operation
        /// never reach the API.
        /// </summary>
        public HttpResponseMessage Integrar()
        {
            try
            {
                switch (Operacao)
                {
                    case ((int)Acao.inserir):
                        return Inserir();
                    case (int)Acao.atualizar:
                        return Atualizar();
                    case (int)Acao.excluir:
                        return Excluir();
                    default:
                        throw new Exception("Nenhuma operação foi informada!");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void ExcluirDaFila()
        {
            try
            {
                // Used after a successful send, so the row leaves the queue.
                BaseModel.ExecutaQuery($"delete from {nomeTabela} where id = {Id}");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Marks the row as failed and stores the response body, time, status code, URI and verb.
        /// TodasPendentes filters on http_codigo_retorno, so the stored status decides whether the
        /// row is picked up again.
        /// </summary>
        public void RegistrarErro(HttpResponseMessage response)
        {
            try
            {
                BaseModel.ExecutaQuery(
                    $"update {nomeTabela}" +
                    $" set possui_erro = 1," +
                    $" mensagem_erro = '{response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ')}'," +
                    $" data_hora_erro = '{Helper.FormataData(DateTime.Now, Helper.TipoData.DATA_HORA_MYSQL)}'," +
                    $" http_codigo_retorno = {(int)response.StatusCode}," +
                    $" uri_erro = '{response.RequestMessage.RequestUri.AbsoluteUri}'," +
                    $" verbo_http_erro = '{response.RequestMessage.Method}'" +
                    $" where id = " + Id.ToString()
                );

                return;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private HttpResponseMessage Inserir()
        {
            try
            {
                // Inserts pass true to request authentication, and the body is the stored Json as
                // it is.
                HttpResponseMessage post = Http.Post($"{Http.BaseUrl}{EndPoint.RecuperaRota(Entidade)}", Json, true);
                // The log is written before returning, so it also holds failed statuses; an
                // exception from the request itself skips the log.
                LogHttp.RegistrarLogEnvio(post, this);
                return post;
            }
            catch (Exception)
            {
                throw;
            }
        }
        private HttpResponseMessage Excluir()
        {
            try
            {
                // Deletes address the record by EntidadeCodigo in the path and send no body.
                HttpResponseMessage delete = Http.Delete($"{Http.BaseUrl}{EndPoint.RecuperaRota(Entidade)}/{EntidadeCodigo}");
                LogHttp.RegistrarLogEnvio(delete, this);
                return delete;
            }
            catch (Exception)
            {
                throw;
            }
        }
        private HttpResponseMessage Atualizar()
        {
            try
            {
                string rota = EndPoint.RecuperaRota(Entidade);

                HttpResponseMessage put;

                // Routes containing orders get the PUT at the bare route, with no code appended.
                if (rota.Contains("orders"))
                {
                    put = Http.Put($"{Http.BaseUrl}{rota}", Json);
                }
                else
                {
                    // Other routes get the code appended: v2 routes as a query string, the rest as
                    // a path segment. With code 15, v2/produtos gives v2/produtos?id=15 and
                    // v1/produtos gives v1/produtos/15; the check matches v2/ anywhere in the
                    // route.
                    put = Http.Put($"{Http.BaseUrl}{rota}{(rota.Contains("v2/") ? "?id=" : "/")}{EntidadeCodigo}", Json);
                }
                LogHttp.RegistrarLogEnvio(put, this);

                return put;
            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}
