/*
 * Sends quotation items to the SGWeb cotacoes-etl endpoints and manages the cotacao_sgweb queue
 * that drives the sending. CotacaoItem's static methods post a whole list of items to the include
 * or exclude endpoint, mark local item rows integrated, and delete processed queue rows by id. Its
 * SQL helpers run on a connection the caller passes, so several statements can share one
 * connection. FilaSGWeb maps queue rows: IntegracoesPendentes returns the rows still to send for
 * one entity, and ExisteIntegracaoPendente tells whether a quotation still has queued work.
 */
using MideZo.Model.SGWeb.Autenticacao;
using MideZo.Model.SGWeb.Cotacao;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Net.Http;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.Cotacao
{
    /// <summary>
    /// One quotation item as posted to the remote API. Only the DataMember properties reach the
    /// JSON, so Index and the queue bookkeeping fields are left out.
    /// </summary>
    [DataContract]
    public class CotacaoItem : BaseModel
    {
        private const string NOME_TABELA = "cotacao_sgweb";

        public int Index { get; set; }

        [DataMember(Name = "cnpjEmpresa")]
        public string CnpjEmpresaItem { get; set; }

        [DataMember(Name = "codigoInternoProduto")]
        public int CodigoInterno { get; set; }

        [DataMember(Name = "codigoBarrasProduto")]
        public string CodigoBarras { get; set; }

        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }

        [DataMember(Name = "unidadeMedida")]
        public string UnidadeMedida { get; set; }

        [DataMember(Name = "quantidadeSolicitada")]
        public decimal QuantidadeSolicitada { get; set; }

        [DataMember(Name = "quantidadeEmbalagem")]
        public int QuantidadeEmbalagem { get; set; }

        [IgnoreDataMember]
        public bool MarcadoParaExclusao { get; set; }

        [IgnoreDataMember]
        public int CodigoCotacao { get; set; }

        [IgnoreDataMember]
        public int CodigoEmpresa { get; set; }

        [IgnoreDataMember]
        public bool PossuiErro { get; set; }

        [IgnoreDataMember]
        public int HttpCodigoRetorno { get; set; }

        public CotacaoItem()
        {
            // Sets the inherited NomeTabela to the local item table.
            NomeTabela = "cotacao_es1";
        }

        /// <summary>
        /// Flags one item of a quotation as integrated with integrada = 3, matching the quotation's
        /// code and company plus the product and its company. The statement runs on the caller's
        /// connection, which this method neither opens nor closes.
        /// </summary>
        public static void AtualizarCotacaoSG(
            int cotacaoCodigo, 
            int cotacaoEmpresa, 
            int cotacaoCodigoProduto, 
            int cotacaoEmpresaProduto,
            IDbConnection conexao_)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL("update cotacao_es1" +
                    " set integrada = 3" + 
                    $" where ctc_cod = {cotacaoCodigo} and ctc_empresa = {cotacaoEmpresa} and es1_cod = {cotacaoCodigoProduto} and ctc_empresa2 = {cotacaoEmpresaProduto}", conexao_);
            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Posts every item in one request to the include endpoint, addressed by the company's CNPJ
        /// and the quotation code. On failure the response is recorded with row id 0 and the item
        /// ids joined by commas; ids 4, 8 and 15 give "4,8,15". With an empty list, nothing is
        /// recorded.
        /// </summary>
        public static bool ExportarItensSGWeb(List<CotacaoItem> itensCotacao_, long codigoCotacao_, int empresa_)
        {
            try
            {
                var postarItensPara = $"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(empresa_)}/cotacoes/{ codigoCotacao_}/itens/incluir";
                var json = JsonConvert.SerializeObject(itensCotacao_);
                var httpResponseMessage = Http.Post(postarItensPara, json, autenticar: true);

                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    return true;
                }
                else
                {
                    var ids = string.Join(",", itensCotacao_.Select(p => p.Id.ToString())?.ToArray());
                    if (!string.IsNullOrEmpty(ids))
                    {
                        new Erro(NOME_TABELA).Registrar(0, httpResponseMessage, ids);
                    }

                    return false;
                }

            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;

            }
        }

        /// <summary>
        /// Works like ExportarItensSGWeb but posts to the exclude endpoint.
        /// </summary>
        public static bool ExcluirItensSGWeb(List<CotacaoItem> itensCotacao_, long codigoCotacao_, int empresa_)
        {
            try
            {
           
                    var postarItensPara = $"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(empresa_)}/cotacoes/{ codigoCotacao_}/itens/excluir";
                var json = JsonConvert.SerializeObject(itensCotacao_);
                var httpResponseMessage = Http.Post(postarItensPara, json, autenticar: true);

                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    return true;
                }
                else
                {
                    var ids = string.Join(",", itensCotacao_.Select(p => p.Id.ToString())?.ToArray());
                    if (!string.IsNullOrEmpty(ids))
                    {
                        new Erro(NOME_TABELA).Registrar(0, httpResponseMessage, ids);
                    }

                    return false;
                }

            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;

            }
        }

        /// <summary>
        /// ids_ is a comma-separated list placed inside in(...), such as "4,8,15". It must hold at
        /// least one id, because an empty in() is not valid SQL. The statement runs on the caller's
        /// connection.
        /// </summary>
        public static void ExcluirDaFilaDeIntegracao(string ids_, IDbConnection conexao_)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL("delete from cotacao_sgweb where id in(" + ids_ + ")", conexao_);
            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

    }

    /// <summary>
    /// In-memory copy of one cotacao_sgweb queue row.
    /// </summary>
    public class FilaSGWeb : BaseModel
    {
        public const int IntegraQuantidadeRegistrosPorVez = 20;

        public int Operacao { get; set; }

        public int CotacaoCodigo { get; set; }

        public int CotacaoEmpresa { get; set; }

        public string Json { get; set; }

        public string DataHoraIntegracao { get; set; }

        public string Entidade { get; set; }

        public bool PossuiErro { get; set; }

        public string MensagemErro { get; set; }

        public string DataHoraErro { get; set; }

        /// <summary>
        /// Returns one entity's queue rows, in id order, that are ready to send. Those are rows
        /// without an error, or whose stored HTTP code is in CODIGOS_FALHA_CONEXAO and so can be
        /// retried, and that also have operacao above 0 and non-empty JSON. Single quotes in
        /// entidade are doubled before it goes into the SQL literal.
        /// </summary>
        public static List<FilaSGWeb> IntegracoesPendentes(string entidade)
        {
            try
            {
                var Integracoes = new List<FilaSGWeb>();

                var instrucaoSql = "select id, entidade, cotacao_codigo, cotacao_empresa, json, operacao, possui_erro, mensagem_erro, data_hora_integracao, data_hora_erro";
                instrucaoSql += " from cotacao_sgweb";
                instrucaoSql += $" where (possui_erro = 0 or http_codigo_retorno in ({Http.CODIGOS_FALHA_CONEXAO})) and entidade = '{entidade?.Replace("'", "''")}' and operacao > 0 and json <> ''";
                instrucaoSql += " order by id";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(instrucaoSql, conexao))
                    {
                        while (reader.Read())
                        {
                            var Integracao = new FilaSGWeb();

                            Integracao.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            Integracao.Entidade = reader.GetString(reader.GetOrdinal("entidade"));
                            Integracao.CotacaoCodigo = reader.GetInt32(reader.GetOrdinal("cotacao_codigo"));
                            Integracao.CotacaoEmpresa = reader.GetInt32(reader.GetOrdinal("cotacao_empresa"));
                            Integracao.Json = reader.GetString(reader.GetOrdinal("json"));
                            Integracao.Operacao = reader.GetInt32(reader.GetOrdinal("operacao"));
                            Integracao.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1;
                            Integracao.MensagemErro = reader.GetString(reader.GetOrdinal("mensagem_erro"));
                            Integracao.DataHoraIntegracao = reader.GetString(reader.GetOrdinal("data_hora_integracao"));
                            // When data_hora_erro is NULL, DataHoraErro is left null. Otherwise
                            // the date is turned into text using the current culture.
                            if (!reader.IsDBNull(reader.GetOrdinal("data_hora_erro")))
                            {
                                Integracao.DataHoraErro = Convert.ToString(reader.GetDateTime(reader.GetOrdinal("data_hora_erro")));
                            }

                            Integracoes.Add(Integracao);
                        }
                    }
                }

                return Integracoes;

            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }


        /// <summary>
        /// Returns true when at least one queue row exists for the quotation and company with
        /// operacao below 5. Rows with operacao 5 or above are not counted.
        /// </summary>
        public static bool ExisteIntegracaoPendente(long codigoCotacao, int codigoEmpresa)
        {
            try
            {

                var instrucaoSql = $"select id from cotacao_sgweb where cotacao_codigo = {codigoCotacao} and cotacao_empresa = {codigoEmpresa} and operacao < 5 limit 1";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(instrucaoSql, conexao))
                    {
                        return reader.Read();
                    }
                }
            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }

        }
    }

}
