/*
 * Holds one queued supplier of a quotation, loaded from a cotacao_sgweb row by
 * Cotacao.CarregarFornecedores. It sends that supplier to the remote API as an insert or, for rows
 * flagged for exclusion, as a removal. After a successful send, Cotacao.Integrar calls
 * AtualizarCotacaoSG and ExcluirDaFilaDeIntegracao. CodigoCotacao, CodigoEmpresa and Id must be
 * set before Integrar, since the URLs and the error record use them.
 */
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using EvneNex.DB;
using EvneNex;
using System.Data.Odbc;
using MideZo.Model.SGWeb.Autenticacao;
using System.Runtime.Serialization;
using System.Reflection;
using System.Net.Http;
using System.Net.Http.Headers;

namespace MideZo.Model.SGWeb.Cotacao
{
    /// <summary>
    /// Among the properties declared here, only cnpj, condicaoPagamento and
    /// permiteAlterarQuantidadeEmbalagem are serialized; the queue fields marked IgnoreDataMember
    /// stay out of the request body.
    /// </summary>
    [DataContract]
    public class CotacaoFornecedor : BaseModel
    {
        #region Constantes
        private const string NOME_TABELA = "cotacao_sgweb";
        #endregion Constantes

        #region Propriedades

        [DataMember(Name = "cnpj")]
        public string Cnpj { get; set; }

        [DataMember(Name = "condicaoPagamento")]
        public string CondicaoPagamento { get; set; }

        [DataMember(Name = "permiteAlterarQuantidadeEmbalagem")]
        public bool PermiteAlterarQuantidadeEmbalagem { get; set; }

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

        #endregion Propriedades

        #region Construtores

        /// <summary>
        /// Sets the base NomeTabela to cotacao_forn, the table AtualizarCotacaoSG updates, unlike
        /// NOME_TABELA, which names the queue.
        /// </summary>
        public CotacaoFornecedor()
        {
            this.NomeTabela = "cotacao_forn";
        }

        /// <summary>
        /// Chooses the removal or the insert endpoint from the flag set from operacao 4 at load
        /// time; returns true only on an HTTP success.
        /// </summary>
        public bool Integrar()
        {
            try
            {
                if (this.MarcadoParaExclusao)
                    return ExcluirSGWeb();
                else
                    return ExportarSGWeb();
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        private bool ExportarSGWeb()
        {
            try
            {
                // This single supplier is wrapped in a one-element list, so the include request
                // body is a JSON array.
                List<CotacaoFornecedor> fornecedores = new List<CotacaoFornecedor>();

                fornecedores.Add(this);

                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(this.CodigoEmpresa)}/cotacoes/{this.CodigoCotacao}/fornecedores/incluir", JsonConvert.SerializeObject(fornecedores));

                if (response.IsSuccessStatusCode)
                {
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(this.Id, response);

                return false;
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod());

                throw;
            }
        }

        private bool ExcluirSGWeb()
        {
            try
            {
                // The removal body is built by hand as a JSON array holding only the Cnpj string.
                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(this.CodigoEmpresa)}/cotacoes/{this.CodigoCotacao}/fornecedores/excluir", $"[\"{this.Cnpj}\"]");

                if (response.IsSuccessStatusCode)
                {
                    return true;
                }
                else
                    new Erro(NOME_TABELA).Registrar(this.Id, response);

                return false;
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Marks the cotacao_forn row of this quotation, company and supplier code with integrada =
        /// 3; the caller resolves the supplier code from the Cnpj.
        /// </summary>
        public void AtualizarCotacaoSG(int cotacaoCodigo, int cotacaoEmpresa, int cotacaoCodigoFornecedor)
        {
            try
            {
                string sql = $"update cotacao_forn";

                sql += " set integrada = 3";

                sql += $" where ctc_cod = {cotacaoCodigo} and ctc_empresa = {cotacaoEmpresa} and cg2_cod = {cotacaoCodigoFornecedor}";

                DBHelper.ExecutaInstrucaoSQL(sql, false);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Removes only this supplier's own queue row, by the id read at load time.
        /// </summary>
        public void ExcluirDaFilaDeIntegracao()
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL($"delete from cotacao_sgweb where id = {this.Id}", false);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod());

                throw;
            }
        }

        #endregion Construtores
    }
}
