/*
 * Sends a purchase order taken from the local cotacao_sgweb integration queue to SGWeb and clears
 * its queue rows once the API accepts it. Integrar branches on the queue row's operation. Insert
 * and edit post the order, then the item batch loaded earlier by CarregarItem, then delete the
 * order and item rows. Delete calls the DELETE route and clears the rows on success or when the
 * API reports the order is not found. The private MarcadoParaExclusao flag carries the API outcome
 * to the queue cleanup. Failures are recorded through Erro against the queue row, and the rows
 * stay queued.
 */
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.Cotacao
{
    [DataContract]
    public class PedidoCompra
    {
        /// <summary>
        /// Table name handed to Erro when API failures are recorded.
        /// </summary>
        private const String NOME_TABELA = "cotacao_sgweb";

        [DataMember(Name = "numero")]
        public Int32 Numero { get; set; }

        [DataMember(Name = "cnpjFornecedor")]
        public String CnpjFornecedor { get; set; }

        [DataMember(Name = "dataEmissao")]
        public String DataEmissao { get; set; }

        [DataMember(Name = "dataFaturamento")]
        public String DataFaturamento { get; set; }

        [DataMember(Name = "dataEntrega")]
        public String DataEntrega { get; set; }

        [DataMember(Name = "condicaoPagamento")]
        public String CondicaoPagamento { get; set; }

        [DataMember(Name = "nomeComprador")]
        public String NomeComprador { get; set; }

        [DataMember(Name = "emailComprador")]
        public String EmailComprador { get; set; }

        [DataMember(Name = "nomeTransportadora")]
        public String NomeTransportadora { get; set; }

        [DataMember(Name = "turnoEntrada")]
        public String TurnoEntrada { get; set; }

        [DataMember(Name = "tipoFrete")]
        public String TipoFrete { get; set; }

        [DataMember(Name = "valorFrete")]
        public Decimal ValorFrete { get; set; }

        [DataMember(Name = "valorDespesa")]
        public Decimal ValorDespesa { get; set; }

        [DataMember(Name = "valorSeguro")]
        public Decimal ValorSeguro { get; set; }

        [DataMember(Name = "valorDescontos")]
        public Decimal ValorDescontos { get; set; }

        [DataMember(Name = "valorBonificacao")]
        public Decimal ValorBonificacao { get; set; }

        [DataMember(Name = "valorSubstTributaria")]
        public Decimal ValorSubstTributaria { get; set; }

        [DataMember(Name = "valorIpi")]
        public Decimal ValorIpi { get; set; }

        [DataMember(Name = "valorTotalGeral")]
        public Decimal ValorTotalGeral { get; set; }

        [DataMember(Name = "status")]
        public Int32 Status { get; set; }

        [DataMember(Name = "quantidadeProdutos")]
        public Int32 QuantidadeProdutos { get; set; }

        /// <summary>
        /// Not serialized with the order: the items go in a separate request made by
        /// PedidoCompraItem.Integrar.
        /// </summary>
        [IgnoreDataMember]
        public PedidoCompraItem PedidoCompraItem { get; set; }

        /// <summary>
        /// Starts false on a new instance. Only a successful ExportarSGWeb or ExcluirSGWeb sets it,
        /// and Integrar clears it when the item batch is skipped or fails, which keeps the queue
        /// rows.
        /// </summary>
        [IgnoreDataMember]
        private Boolean MarcadoParaExclusao { get; set; }

        /// <summary>
        /// Reads only the first item row by id for this quotation and company; rows with higher ids
        /// are ignored. Its json column is deserialized as a list of items. NumeroPedido is copied
        /// from Numero, so the order must already be populated. With no matching row
        /// PedidoCompraItem is left untouched, and Integrar then has no batch to read after a
        /// successful post.
        /// </summary>
        public void CarregarItem(FilaSGWeb pedidoCompra)
        {
            try
            {
                String query = $"select id, json, operacao, cotacao_codigo, cotacao_empresa, possui_erro, http_codigo_retorno";
                query += $" from cotacao_sgweb";
                query += $" where cotacao_codigo = {pedidoCompra.CotacaoCodigo} and cotacao_empresa = {pedidoCompra.CotacaoEmpresa} and entidade = 'pedido_compra_item'";
                query += $"  order by id";

                using (IDbConnection conexao = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conexao))
                    {
                        if (reader.Read())
                        {
                            PedidoCompraItem = new PedidoCompraItem();
                            PedidoCompraItem.Itens = new System.Collections.Generic.List<Model.SGWeb.Cotacao.PedidoCompraItem>();
                            PedidoCompraItem.Itens = BaseModel.DeserializeJSon<System.Collections.Generic.List<Model.SGWeb.Cotacao.PedidoCompraItem>>(reader.GetString(reader.GetOrdinal("json")));
                            PedidoCompraItem.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            PedidoCompraItem.CodigoCotacao = reader.GetInt32(reader.GetOrdinal("cotacao_codigo"));
                            PedidoCompraItem.CodigoEmpresa = reader.GetInt32(reader.GetOrdinal("cotacao_empresa"));
                            // possui_erro is stored as an integer; only 1 counts as an error.
                            PedidoCompraItem.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1 ? true : false;
                            PedidoCompraItem.HttpCodigoRetorno = reader.GetInt32(reader.GetOrdinal("http_codigo_retorno"));
                            PedidoCompraItem.NumeroPedido = Numero;
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        public void Integrar(FilaSGWeb pedidoCompra)
        {
            try
            {
                // Operacao is the integer queue value compared against Acao members; any other
                // value does nothing.
                switch (pedidoCompra.Operacao)
                {
                    case (Int32)Acao.Inserir:
                    case (Int32)Acao.Editar:
                        if (ExportarSGWeb(pedidoCompra))
                        {
                            // The items are sent when the batch has no recorded error, or when its
                            // recorded HTTP code is in the comma-separated
                            // Http.CODIGOS_FALHA_CONEXAO list. For example, if that list contains
                            // the stored code, the batch is retried; any other stored error code
                            // skips it and keeps the rows.
                            if ((PedidoCompraItem.PossuiErro && Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(PedidoCompraItem.HttpCodigoRetorno.ToString())) || !PedidoCompraItem.PossuiErro)
                            {
                                if (PedidoCompraItem.Integrar())
                                {
                                    // The item batch removes its own queue entry first; the order
                                    // rows are then deleted below only while the flag is still
                                    // set.
                                    PedidoCompraItem.ExcluirDaFilaDeIntegracao();
                                }
                                else
                                {
                                    MarcadoParaExclusao = false;
                                }
                            }
                            else
                            {
                                MarcadoParaExclusao = false;
                            }

                            if (MarcadoParaExclusao)
                            {
                                ExcluirDaFilaDeIntegracao(pedidoCompra);
                            }
                        }
                        break;
                    case (Int32)Acao.Excluir:
                        ExcluirSGWeb(pedidoCompra);
                        if (MarcadoParaExclusao)
                        {
                            ExcluirDaFilaDeIntegracao(pedidoCompra);
                        }
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Posts this order as JSON, so IgnoreDataMember members are left out, to the route built
        /// from the company's CNPJ and the quotation code. It returns false after recording a
        /// non-success response, and Integrar then does nothing more with the row.
        /// </summary>
        private Boolean ExportarSGWeb(FilaSGWeb pedidoCompra)
        {
            try
            {
                var response = Http.Post(
                    String.Format($"{Http.BaseUrl}" + EndPoint.POST_PEDIDO_COMPRA, Empresa.ObterCnpj(pedidoCompra.CotacaoEmpresa), pedidoCompra.CotacaoCodigo),
                    JsonConvert.SerializeObject(this), true
                );
              
                if (response.IsSuccessStatusCode)
                {
                    MarcadoParaExclusao = true;
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(pedidoCompra.Id, response);
                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes every order and item row for this quotation and company with an id up to and
        /// including this row's id. With id 40, rows 12, 35 and 40 of that quotation go, but row 41
        /// stays for a later pass.
        /// </summary>
        private void ExcluirDaFilaDeIntegracao(FilaSGWeb pedidoCompra)
        {
            try
            {
                String sql = $"delete from cotacao_sgweb where id <= {pedidoCompra.Id} and cotacao_codigo = {pedidoCompra.CotacaoCodigo} and cotacao_empresa = {pedidoCompra.CotacaoEmpresa} and (entidade = 'pedido_compra' or entidade = 'pedido_compra_item')";
                DBHelper.ExecutaInstrucaoSQL(sql, false);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Sends the DELETE for this order's Numero and reads the body synchronously. A body
        /// containing "Pedido não encontrado" counts as success, so an order already gone from
        /// SGWeb still clears the queue; otherwise the error is recorded and the flag is left as it
        /// was.
        /// </summary>
        private void ExcluirSGWeb(FilaSGWeb cotacao)
        {

            try
            {
                 var response = Http.Delete(
                     String.Format($"{Http.BaseUrl}" + EndPoint.DELETE_PEDIDO_COMPRA, Empresa.ObterCnpj(cotacao.CotacaoEmpresa), cotacao.CotacaoCodigo, Numero)
                 );

                var message = response.Content.ReadAsStringAsync().Result;

                if (response.IsSuccessStatusCode || message.Contains("Pedido não encontrado"))
                {
                    MarcadoParaExclusao = true;
                    return;
                }

                new Erro(NOME_TABELA).Registrar(cotacao.Id, response);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
