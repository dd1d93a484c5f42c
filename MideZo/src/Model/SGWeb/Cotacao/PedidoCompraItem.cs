/*
 * Describes one purchase-order item and, through Integrar, posts the list held in Itens to the
 * include endpoint of order NumeroPedido under a quotation and company. The instance works as a
 * carrier: the request body is the serialized Itens list, not its own fields. CodigoEmpresa,
 * CodigoCotacao, NumeroPedido, Itens and Id are not set anywhere in this file, so the caller must
 * fill them before Integrar. After a successful send, ExcluirDaFilaDeIntegracao drops the queue
 * row by Id.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using EvneNex.DB;
using EvneNex;
using System.Data.Odbc;
using System.Runtime.Serialization;
using System.Reflection;
using System.Net.Http;
using System.Net.Http.Headers;

namespace MideZo.Model.SGWeb.Cotacao
{
    /// <summary>
    /// The DataMember names are the JSON keys used when items of this type are serialized inside
    /// another instance's Itens list.
    /// </summary>
    [DataContract]
    public class PedidoCompraItem : BaseModel
    {
        private const string NOME_TABELA = "cotacao_sgweb";

        [DataMember(Name = "codigoInternoProduto")]
        public int CodigoInternoProduto { get; set; }

        [DataMember(Name = "codigoProdutoFornecedor")]
        public string CodigoProdutoFornecedor { get; set; }

        [DataMember(Name = "codigoBarras")]
        public string CodigoBarras { get; set; }

        [DataMember(Name = "descricaoProduto")]
        public string DescricaoProduto { get; set; }

        [DataMember(Name = "unidadeMedida")]
        public string UnidadeMedida { get; set; }

        [DataMember(Name = "valorPrecoUnitario")]
        public decimal ValorPrecoUnitario { get; set; }

        [DataMember(Name = "quantidade")]
        public decimal Quantidade { get; set; }

        [DataMember(Name = "avulso")]
        public bool Avulso { get; set; }

        [DataMember(Name = "valorPreco")]
        public decimal ValorPreco { get; set; }

        [DataMember(Name = "valorDesconto")]
        public decimal ValorDesconto { get; set; }

        [DataMember(Name = "valorFrete")]
        public decimal ValorFrete { get; set; }

        [DataMember(Name = "valorTotal")]
        public decimal ValorTotal { get; set; }

        [IgnoreDataMember]
        public int CodigoCotacao { get; set; }

        [IgnoreDataMember]
        public int CodigoEmpresa { get; set; }

        [IgnoreDataMember]
        public bool PossuiErro { get; set; }

        [IgnoreDataMember]
        public int HttpCodigoRetorno { get; set; }

        /// <summary>
        /// The items sent by ExportarSGWeb, serialized as a JSON array of their DataMember fields.
        /// </summary>
        [IgnoreDataMember]
        public List<PedidoCompraItem> Itens { get; set; }

        [IgnoreDataMember]
        public int NumeroPedido { get; set; }

        /// <summary>
        /// Deletes the queue row whose id is this instance's Id.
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

        /// <summary>
        /// Exceptions are rethrown as they are, without the DBHelper log call that the other
        /// classes make.
        /// </summary>
        public bool Integrar()
        {
            try
            {
                return ExportarSGWeb();
            }
            catch (Exception)
            {

                throw;
            }
        }

        private bool ExportarSGWeb()
        {
            try
            {
                // A non-success response is passed to Erro with this Id and gives false; it raises
                // no exception.
                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(this.CodigoEmpresa)}/cotacoes/{this.CodigoCotacao}/pedidos/{NumeroPedido}/itens/incluir", JsonConvert.SerializeObject(this.Itens));

                if (response.IsSuccessStatusCode)
                {
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(this.Id, response);

                return false;
            }
            catch (Exception)
            {

                throw;
            }
        }
    }
}
