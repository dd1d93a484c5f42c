/*
 * Records MercaFacil transactions in per-branch log tables provided by TransacoesRepository.
 * GravarId stores each transaction id with its date in an ids table. NomeTabela later uses that
 * date to pick the log table for the id. CriarTransacao inserts the log row with status 0. The
 * update methods rewrite status, response JSON and request time, and ErroTransacao flags an error.
 * Every access to a log row first runs the ids lookup on its own connection, then runs the main
 * query.
 */
using System;
using ZenriVan.Enums;
using ZenriVan.Enums.Mercafacil;
using ZenriVan.Repositories;
using ZenriVan.Services;
using ZenriVan.Services.Mercafacil;
using MySql.Data.MySqlClient;
using Newtonsoft.Json;
using EvneNex.DB;
using EvneNex.Model;

namespace ZenriVan.Repositories.Mercafacil
{
    public class MercafacilTransacoesRepository
    {
        private readonly NomesTabelaService _tabelaService;
        private readonly TransacoesRepository _transacoesRepository;

        public MercafacilTransacoesRepository()
        {
            _tabelaService = new NomesTabelaService();
            // The mapping text gives the status names their numbers: Start 0, PreApply 1, Apply 2,
            // Confirm 3 and Cancel 4.
            _transacoesRepository = new TransacoesRepository(TipoIntegracao.MERCAFACIL, "Start=0, PreApply=1, Apply=2, Confirm=3,Cancel=4");
        }

        /// <summary>
        /// The table is chosen from the date GravarId recorded for the transaction, so a step taken
        /// after midnight or a month end still reaches its row. An id with no recorded date, or a
        /// failed lookup, takes the current clock.
        /// </summary>
        private string NomeTabela(int loja, string transacaoId)
        {
            var data = DateTime.Now;
            try
            {
                using (var conexao = DBHelper.ConexaoBD())
                using (var comando = conexao.CreateCommand())
                {
                    comando.CommandText = $"select data from {_tabelaService.TabelaMercafacilTransacoesIds()} where id = @id";
                    comando.Parameters.Add(new MySqlParameter("@id", transacaoId));
                    if (comando.ExecuteScalar() is DateTime registrada) data = registrada;
                }
            }
            catch (Exception)
            {
            }
            return this._transacoesRepository.TabelaLogTransacao(loja, data);
        }

        /// <summary>
        /// Returns the stored register as text. It returns an empty string both when the id has no
        /// row and when any error happens, so a caller cannot tell the two apart.
        /// </summary>
        public string CaixaTransacao(string transacaoId, int loja)
        {
            try
            {
                var query = $"select caixa from {NomeTabela(loja, transacaoId)} where id = '{Escapar(transacaoId)}'";

                using (var conexao = DBHelper.ConexaoBD())
                {
                    using (var dataReader = DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dataReader.Read())
                        {
                            return dataReader["caixa"].ToString();   
                        }
                        else
                        {
                            return "";
                        }
                    }
                }
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Returns 0 when the id is missing or the query fails. That is the same number the mapping
        /// gives Start, so a missing row reads like a started transaction.
        /// </summary>
        public int ConsutaStatusTransacao(string transacaoId, int loja)
        {
            try
            {
                var query = $"select status from {NomeTabela(loja, transacaoId)} where id = '{Escapar(transacaoId)}'";

                using (var conexao = DBHelper.ConexaoBD())
                {
                    using (var dataReader = DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dataReader.Read())
                        {
                            return Convert.ToInt32(dataReader["status"]);
                        }
                        else
                        {
                            return 0;
                        }
                    }
                }
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Unlike the lookups above, errors are rethrown. A failing query therefore surfaces in
        /// CriarTransacao instead of being read as a missing transaction.
        /// </summary>
        public bool TransacaoExiste(string transacaoId, int loja)
        {
            try
            {
                var query = $"select id from {NomeTabela(loja, transacaoId)} where id = '{Escapar(transacaoId)}'";

                using (var conexao = DBHelper.ConexaoBD())
                {
                    using (var dataReader = DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dataReader.Read())
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Only the calendar day of data is stored, and that day is what NomeTabela uses to pick
        /// the log table. Returns false on any exception, and otherwise returns whatever
        /// BaseModel.ExecutaQuery reports.
        /// </summary>
        public bool GravarId(Guid id, string caixa, string rv, DateTime data, int loja)
        {
            try
            {
                return BaseModel.ExecutaQuery(string.Format("insert into {0} (id,caixa,cupom, data, loja) values ('{1}','{2}','{3}','{4:yyyy-MM-dd}','{5}')",
                    _tabelaService.TabelaMercafacilTransacoesIds(), id, Escapar(caixa), Escapar(rv), data, loja));
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Idempotent by id: if the row already exists in the chosen table, it returns true without
        /// writing. A new row starts with status 0, no error flag, and the serialized response as
        /// json_retorno.
        /// </summary>
        public bool CriarTransacao(int loja, string id, object response, string rv, string caixa)
        {
            var json = JsonConvert.SerializeObject(response);
            var data = DateTime.Now;

            if (TransacaoExiste(id, loja))
                return true;

            return BaseModel.ExecutaQuery("INSERT INTO `" + NomeTabela(loja, id) + "` (`id`, `loja`, `data`,`rv`, `caixa`, `status`, `json_retorno`, `possui_erro`, `data_requisicao`, `hora_requisicao`) " + 
                $"VALUES ('{Escapar(id)}', {loja}, '{data:yyyy/MM/dd}','{Escapar(rv)}' ,'{Escapar(caixa)}' , {0}, '{Escapar(json)}', 0, '{data:yyyy/MM/dd}', '{data:HH:mm:ss}');");
        }

        /// <summary>
        /// Overwrites status, response JSON, request date and time, CPF and the identify flag,
        /// which is stored as 0 or 1. An empty cpf clears the stored CPF.
        /// </summary>
        public bool AtualizarTransacao(int loja, string id, object response, StatusTransacao status, string cpf = "", bool identificar = true)
        {
            var json = JsonConvert.SerializeObject(response);
            var data = DateTime.Now;

            return BaseModel.ExecutaQuery($"UPDATE `{NomeTabela(loja, id)}` SET status =  {(int)status}, json_retorno = '{Escapar(json)}', data_requisicao = '{data:yyyy/MM/dd}', hora_requisicao = '{data:HH:mm:ss}', cpf = '{Escapar(cpf)}', identificar = {Convert.ToInt16(identificar)} where id = '{Escapar(id)}'");
        }

        /// <summary>
        /// Marks the row as Cancel and records the cancellation type. A null response stores an
        /// empty json_retorno instead of the text "null" that serialization would give.
        /// </summary>
        public bool AtualizarTransacaoCancelamento(int loja, string id, object response, TipoCancelamento tipoCancelamento)
        {
            var json = response != null ? JsonConvert.SerializeObject(response) : null;
            var data = DateTime.Now;

            return BaseModel.ExecutaQuery($"UPDATE `{NomeTabela(loja, id)}` SET status =  {(int)StatusTransacao.Cancel}, json_retorno = '{Escapar(json ?? "")}', data_requisicao = '{data:yyyy/MM/dd}', hora_requisicao = '{data:HH:mm:ss}', tipo_cancelamento = {(int)tipoCancelamento} where id = '{Escapar(id)}'"); 
        }

        /// <summary>
        /// Sets only possui_erro and leaves the status and JSON as they are.
        /// </summary>
        public bool ErroTransacao(int loja, string id)
        {
            return BaseModel.ExecutaQuery("UPDATE `" + NomeTabela(loja, id) + $"` SET possui_erro = 1 where id = '{Escapar(id)}'", true, true);
        }

        /// <summary>
        /// Null passes through, and interpolation then writes it as empty text.
        /// </summary>
        private static string Escapar(string valor) => valor == null ? null : MySqlHelper.EscapeString(valor);
    }
}
