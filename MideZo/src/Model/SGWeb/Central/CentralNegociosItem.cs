using MideZo.Model.SGWeb;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Net.Http;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.Central
{
    /// <summary>
    /// Newtonsoft.Json honours DataContract here, so only DataMember properties go into the item
    /// payload, under the names given; IgnoreDataMember properties stay local.
    /// </summary>
    [DataContract]
    public class CentralNegociosItem : BaseModel
    {
        #region Metodos Construtores 

        /// <summary>
        /// Local rows are read from centralnegocios_itens, while HTTP errors are registered under
        /// NOME_TABELA, the integration queue table.
        /// </summary>
        public CentralNegociosItem() : base()
        {
            this.NomeTabela = "centralnegocios_itens";
        }

        #endregion Metodos Construtores 

        #region Declaracao de variaveis e constantes 

        /// <summary>
        /// Errors are registered under this queue table with this object's Id, so Id is expected to
        /// hold the queue row id, the same key ExcluirDaFilaDeIntegracao deletes by.
        /// </summary>
        private const string NOME_TABELA = "centralnegocios_sgweb";

        #endregion Declaracao de variaveis e constantes

        #region Propriedades

        /// <summary>
        /// Código interno do produto
        /// </summary>
        [DataMember(Name = "codigoInternoProduto")]
        public int CodigoInterno { get; set; }

        /// <summary>
        /// Código de barras - EMAN (Código de barras do produto ou o prodigo interno do produto)
        /// </summary>
        [DataMember(Name = "codigoBarrasProduto")]
        public string CodigoBarras { get; set; }

        /// <summary>
        /// Descrição do produto
        /// </summary>
        [DataMember(Name = "descricaoProduto")]
        public string DescricaoProduto { get; set; }

        /// <summary>
        /// Unidade de medida com que a negociação é cadastrada - Sinalizar à Terceiro quais unidades usar nas requisições (Informar igual ao descrito no ERP)
        /// </summary>
        [DataMember(Name = "unidadeMedida")]
        public string UnidadeMedida { get; set; }

        /// <summary>
        /// Fator da conversão da unidade principal do produto e a unidade "U", exemplo: 1 caixa é igual a 20 unidades. Ou valor "1" caso a unidade principal seja "U" ou não houver conversão de unidade
        /// </summary>
        [DataMember(Name = "unidadeConversao")]
        public decimal UnidadeConversao { get; set; }

        /// <summary>
        /// Preço de negociação ("preço da vantagem")
        /// </summary>
        [DataMember(Name = "precoNegociado")]
        public decimal PrecoNegociado { get; set; }

        /// <summary>
        /// Preço de custo - exclusivo para Sugestão de Pedido Quinzenal
        /// </summary>
        [DataMember(Name = "precoCompra")]
        public decimal PrecoCompra { get; set; }

        /// <summary>
        /// Preço de venda - exclusivo para Sugestão de Pedido Quinzenal
        /// </summary>
        [DataMember(Name = "precoVenda")]
        public decimal PrecoVenda { get; set; }

        /// <summary>
        /// Valor
        /// </summary>
        [DataMember(Name = "precoEmbalagem")]
        public decimal PrecoEmbalagem { get; set; }

        /// <summary>
        /// Custo de frete do produto
        /// </summary>
        [DataMember(Name = "valorFrete")]
        public decimal ValorFrete { get; set; }

        /// <summary>
        /// Item faz parte do encarte vigente
        /// </summary>
        [DataMember(Name = "possuiEncarte")]
        public bool PossuiEncarte { get; set; }

        /// <summary>
        /// Quantidade mínima a solicitar (Quantidade de múltiplos)
        /// </summary>
        [DataMember(Name = "quantidadeMinima")]
        public decimal QuantidadeMinima { get; set; }

        /// <summary>
        /// Quantidade máxima a solicitar (Quantidade de múltiplos)
        /// </summary>
        [DataMember(Name = "quantidadeMaxima")]
        public decimal QuantidadeMaxima { get; set; }

        /// <summary>
        /// Tipo de ação da oferta 
        /// </summary>
        [DataMember(Name = "tipoAcao")]
        public byte TipoAcao { get; set; }

        /// <summary>
        /// Controla estoque 
        /// </summary>
        [DataMember(Name = "controleEstoque")]
        public bool ControleEstoque { get; set; }

        /// <summary>
        /// Quantidade em estoque 
        /// </summary>
        [DataMember(Name = "quantidadeEstoque")]
        public decimal QuantidadeEstoque { get; set; }

        /// <summary>
        /// Peso bruto
        /// </summary>
        [DataMember(Name = "pesoBruto")]
        public double PesoBruto { get; set; }

        /// <summary>
        /// Peso líquido
        /// </summary>
        [DataMember(Name = "pesoLiquido")]
        public double PesoLiquido { get; set; }

        /// <summary>
        /// Observações
        /// </summary>
        [DataMember(Name = "observacoes")]
        public string Observacoes { get; set; }

        /// <summary>
        /// Lista das condições de pagamento. 
        /// "O sistema ERP deve extrair aqui as condições que 
        /// estão em algum catálogo/tabela/encarte, 
        /// as outras não precisam ser extraídas
        /// "
        /// </summary>
        [DataMember(Name = "condicoesPagamento")]
        public List<CentralNegociosCondicaoPagamento> CodicoesPagameto { get; set; }
        
        /// <summary>
        /// Flag para indicar que o registro pode ser excluído pois o sgweb confirmou a exclusão deste 
        /// </summary>
        [IgnoreDataMember]
        public bool MarcadoParaExclusao { get; set; }

        /// <summary>
        /// Código da central deste item
        /// </summary>
        [IgnoreDataMember]
        public int CodigoCentral { get; set; }

        /// <summary>
        /// Retorno do sgweb na integração
        /// </summary>
        [IgnoreDataMember]
        public bool PossuiErro { get; set; }

        /// <summary>
        /// Not sent in the payload. Queue rows whose stored status is 401, 408, 502, 503 or 504 are
        /// picked up again by FilaSGWeb.IntegracoesPendentes even when flagged with an error.
        /// </summary>
        [IgnoreDataMember]
        public int HttpCodigoRetorno { get; set; }

        #endregion Propriedades

        #region Metodos Privados

        /// <summary>
        /// Envia registro para SG Web
        /// </summary>
        private bool ExportarSGWeb()
        {
            try
            {
                // The include route takes a JSON array, so this single item is wrapped in a
                // one-element list.
                List<CentralNegociosItem> itemT = new List<CentralNegociosItem>();
                itemT.Add(this);
                // CodigoCentral fills the {0} of the route. A non-success status returns false
                // after logging; exceptions from the call itself propagate.
                HttpResponseMessage result = Http.Post(string.Format(Http.BaseUrl + EndPoint.POST_ITEM, this.CodigoCentral), Newtonsoft.Json.JsonConvert.SerializeObject(itemT), true);
                if (result.IsSuccessStatusCode)
                {
                    return true;
                }
                else
                {
                    new Erro(NOME_TABELA).Registrar(base.Id, result, null);
                    return false;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Envia pedido para exclusão no SG Web
        /// </summary>
        private bool ExcluirSGWeb()
        {
            try
            {
                // The exclusion body is a JSON array of internal product codes built by hand, e.g.
                // code 1234 is sent as "[1234]".
                HttpResponseMessage result = Http.Post(string.Format(Http.BaseUrl + EndPoint.POST_EXCLUIR_ITEM, this.CodigoCentral), "[" + this.CodigoInterno.ToString() + "]", true);
                if (result.IsSuccessStatusCode)
                {
                    MarcadoParaExclusao = true;
                    return true;
                }
                else
                {
                    new Erro(NOME_TABELA).Registrar(base.Id, result, null);
                    return false;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sets integrada = 3 on the item row and then on its payment-condition rows, both filtered
        /// by the same central and product codes.
        /// </summary>
        public void AtualizarCentralSG(int centralCodigo, int centralCodigoProduto)
        {
            try
            {
                string sql = string.Format("update centralnegocios_itens");
                sql += " set integrada = 3";
                sql += string.Format(" where cen_codigo = {0} and es1_cod = {1}", centralCodigo, centralCodigoProduto);

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(sql, cx, false);

                    // Only the table name is swapped, so centralnegocios_itens_pgto must carry the
                    // same cen_codigo and es1_cod columns.
                    sql = sql.Replace("centralnegocios_itens", "centralnegocios_itens_pgto");

                    DBHelper.ExecutaInstrucaoSQL(sql, cx, false);
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        /// <summary>
        /// Exclui da fila de integração do SGWEB
        /// </summary>
        public void ExcluirDaFilaDeIntegracao()
        {
            try
            {
                // Id here is the queue row id in centralnegocios_sgweb, not a key of
                // centralnegocios_itens.
                string sql = string.Format("delete from centralnegocios_sgweb where id = {0}", Id);

                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(sql, cx, false);
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        #endregion

        #region Metodos Publicos

        /// <summary>
        /// Verifica se é pra incluir/alterar ou excluir o item da central e realiza a integração 
        /// com o sistema SG Web
        /// </summary>
        public bool Integrar()
        {
            try
            {
                // MarcadoParaExclusao decides the call: true sends the exclusion, false the
                // include/update. False is returned only for non-success HTTP statuses.
                if (MarcadoParaExclusao)
                {
                    return ExcluirSGWeb();
                }
                else
                {
                    return ExportarSGWeb();
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fills only the keys, freight, packaging price and action type. When no row matches, the
        /// object keeps its zero defaults, and callers then use those zeros as prices.
        /// </summary>
        public void Carregar(int codigoInternoProduto, int codigoCentral)
        {
            try
            {
                string sql = string.Format("select * from centralnegocios_itens where es1_cod = {0} and cen_codigo = {1}", codigoInternoProduto, codigoCentral);
                using (IDbConnection cx = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, cx, -1, CommandBehavior.Default))
                    {
                        if (dr.Read())
                        {
                            this.CodigoCentral = dr.GetInt32(dr.GetOrdinal("cen_codigo"));
                            this.CodigoInterno = dr.GetInt32(dr.GetOrdinal("es1_cod"));
                            this.ValorFrete = dr.GetDecimal(dr.GetOrdinal("cen_frete"));
                            // Packaging price is the purchase price times the conversion factor,
                            // e.g. 2.50 with a factor of 12 gives 30.00.
                            this.PrecoEmbalagem = dr.GetDecimal(dr.GetOrdinal("cen_prcompra")) * dr.GetDecimal(dr.GetOrdinal("cen_convun"));
                            // cen_direto must be in 0–255, otherwise byte.Parse throws
                            // OverflowException.
                            this.TipoAcao = byte.Parse(dr.GetInt32(dr.GetOrdinal("cen_direto")).ToString());
                        }
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }
        }

        #endregion

    }
}
