/*
 * Fetches quotation prices still waiting for integration from the SGWeb API and writes each one,
 * with the supplier's markup added, into the local cotacao_forn table. It then reports the item
 * list back to the API through the integrated endpoint. PendentesConsultaPrecoSGWeb lists the
 * local quotations to ask about, returning each one's company CNPJ, company code and quotation
 * number. Constructing CotacaoPreco for a company and quotation runs the GET and fills Content.
 * Itens.AtualizarPreco writes one returned item locally using the local company code.
 * AtualizarItensIntegradosNoSGWeb PUTs the whole loaded item list.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;

namespace MideZo.Model.SGWeb.Cotacao
{
    /// <summary>
    /// Mirrors the API response body: a single "content" object holding the items and their
    /// pagination. The constructor makes the HTTP call, so an instance cannot be built without
    /// reaching the API.
    /// </summary>
    [DataContract]
    public class CotacaoPreco
    {
        [DataMember(Name = "content")]
        public Content Content { get; set; }

        /// <summary>
        /// Requests only page 0 with a page size of 100; no later pages are fetched. A
        /// numeroCotacao of zero or less leaves out the quotation filter, so all pending items for
        /// the company are asked for. For example, quotation 15 ends the query with
        /// "&amp;cnpjEmpresa=&lt;cnpj&gt;&amp;numeroCotacao=15".
        /// </summary>
        public CotacaoPreco(String cnpjEmpresa, Int32 numeroCotacao)
        {
            Content = new Content();
            Content.Paginacao = new Paginacao();
            Content.Itens = new List<Itens>();

            String pagination = $"?Pagination.IndexFrom=0&Pagination.PageIndex=0&Pagination.PageSize=100&cnpjEmpresa={cnpjEmpresa}";
            if(numeroCotacao > 0)
            {
                pagination += $"&numeroCotacao={numeroCotacao}";
            }

            // Every space is stripped from the assembled URL, including any inside the CNPJ,
            // before the GET; the response body is deserialized into a temporary CotacaoPreco.
            CotacaoPreco precosPendentes = BaseModel.DeserializeJSon<CotacaoPreco>(Http.Get(($"{Http.BaseUrl}{EndPoint.GET_PRECOS_PENDENTES}" + $"{pagination}")
                .Replace(" ", "")));

            // The empty objects created above are replaced by what the API returned. Itens may end
            // up null when the response has no "items", which is why the PUT method checks for
            // null.
            Content.Paginacao = precosPendentes.Content.Paginacao;
            Content.Itens = precosPendentes.Content.Itens;
        }

        /// <summary>
        /// Sends all loaded items as one JSON array. Newtonsoft honours the DataMember names and
        /// leaves out null Preco, QuantidadeEmbalagem and Observacao. A null list sends nothing,
        /// while an empty list is still sent as "[]". A non-success status throws with the response
        /// body appended to the message.
        /// </summary>
        public void AtualizarItensIntegradosNoSGWeb()
        {
            try
            {
                if (Content.Itens != null)
                {
                    HttpResponseMessage responsePut = Http.Put($"{Http.BaseUrl}{EndPoint.POST_PRECOS_COTACAO}",
                        JsonConvert.SerializeObject(Content.Itens));

                    if (!responsePut.IsSuccessStatusCode)
                    {
                        var error = responsePut.Content.ReadAsStringAsync().Result;
                        throw new Exception("Ocorreu um erro ao atualizar um produto integrado na cotação SGWEB: " + error);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Loads configuration through TokenBody to get DiasAtualizaPreco and keeps quotations
        /// whose end date is on or after today minus that many days. With DiasAtualizaPreco 5 and a
        /// system date of day 20, ctc_dtfim must be day 15 or later. GROUP BY collapses duplicate
        /// joined rows. The method returns an empty list when nothing matches.
        /// </summary>
        public static List<CotacaoPendente> PendentesConsultaPrecoSGWeb()
        {
            var listaPendentes = new List<CotacaoPendente>();

            try
            {
                TokenBody tokenBody = new TokenBody();
                tokenBody.CarregarConfig();

                // Date drops the time of day, so the cutoff falls at midnight; subtracting from
                // zero negates the configured day count.
                DateTime dataFim = Helper.DataSistema().Date.AddDays((0 - tokenBody.DiasAtualizaPreco));

                String sql = "select c.ctc_cod, c.ctc_empresa, e.emp_cgc from cotacao c " +
                $"inner join empresa e on e.emp_codigo = c.ctc_empresa " +
                $"where c.status = 0 and c.integrada = 3 " +
                $"and c.ctc_dtfim >= '{Helper.FormataData(dataFim, Helper.FormatoData.FormataUS)}' " +
                $"group by c.ctc_cod, c.ctc_empresa";

                using (IDbConnection conexao = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conexao))
                    {
                        while(reader.Read())
                        {
                            var pendente = new CotacaoPendente();
                            pendente.cnpjEmpresa = reader.GetString(reader.GetOrdinal("emp_cgc"));
                            pendente.codigoEmpresa = reader.GetInt32(reader.GetOrdinal("ctc_empresa"));
                            pendente.numeroCotacao = reader.GetInt32(reader.GetOrdinal("ctc_cod"));

                            listaPendentes.Add(pendente);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return listaPendentes;
        }
    }

    /// <summary>
    /// One priced line returned by the API, identified by company CNPJ, quotation number, supplier
    /// CNPJ and internal product code. The same objects are serialized back in the integrated PUT.
    /// </summary>
    [DataContract]
    public class Itens
    {
        [DataMember(Name = "cnpjEmpresa")]
        public String CnpjEmpresa { get; set; }

        [DataMember(Name = "numeroCotacao")]
        public Int32 NumeroCotacao { get; set; }

        [DataMember(Name = "cnpjFornecedor")]
        public String CnpjFornecedor { get; set; }

        [DataMember(Name = "codigoInternoProduto")]
        public Int32 CodigoInternoProduto { get; set; }

        [DataMember(Name = "preco", EmitDefaultValue = false)]
        public Decimal? Preco { get; set; }

        [DataMember(Name = "quantidadeEmbalagem", EmitDefaultValue = false)]
        public Decimal? QuantidadeEmbalagem { get; set; }

        [DataMember(Name = "observacao", EmitDefaultValue = false)]
        public String Observacao { get; set; }

        /// <summary>
        /// Adds the supplier's percentage markup and writes price, pack quantity, markup amount and
        /// note into cotacao_forn. Example: Preco 10.00 with a 5 percent markup gives vlrPct 0.50
        /// and PrecoRetorno 10.50. When the supplier CNPJ resolves to no code above zero, nothing
        /// is written, yet the method still returns true; it only fails by throwing.
        /// </summary>
        public Boolean AtualizarPreco(Int32 codigoEmpresa)
        {
            Int32 percentualAcrescimo = 100;
            Decimal? vlrPct;
            Decimal? PrecoRetorno;
            int CodigoFornecedor;
            try
            {

                vlrPct = Fornecedor.RecuperaValorAcrescimoNaCotacao(CnpjFornecedor);
                // vlrPct changes meaning here, from a percentage to an absolute amount; a null
                // Preco makes it and PrecoRetorno null.
                vlrPct = (Preco * vlrPct) / percentualAcrescimo;
                PrecoRetorno = Preco + vlrPct;

                CodigoFornecedor = Fornecedor.RecuperaCodigoPeloCNPJ(CnpjFornecedor);

                if (CodigoFornecedor > 0)
                {
                    String observacaoTratada = "";
                    // The note sits inside a quoted SQL literal, so it is trimmed and its single
                    // quotes are removed. A null note becomes an empty string, so the column is
                    // always overwritten.
                    if (Observacao != null)
                    {
                        observacaoTratada = Observacao.Trim().Replace("'", "");
                    }

                    // Decimals are expected in the form 1.234,56: dots are removed and the comma
                    // becomes a point, giving 1234.56. A null value falls back to the column's own
                    // name, so that column keeps its current value.
                    String sqlCotacaoForn = "update cotacao_forn " +
                    $"set ctc_preco = {PrecoRetorno?.ToString().Replace(".", "").Replace(",", ".") ?? "ctc_preco"}, " +
                    $"ctc_qemb = {QuantidadeEmbalagem?.ToString().Replace(".", "").Replace(",", ".") ?? "ctc_qemb"}, " +
                    $"acrescimo = {vlrPct?.ToString().Replace(".", "").Replace(",", ".") ?? "acrescimo"}, " +
                    $"observacao = '{observacaoTratada}' " +
                    $"where ctc_cod = {NumeroCotacao} and ctc_empresa = {codigoEmpresa} " +
                    $"and cg2_cod = {CodigoFornecedor} and es1_cod = {CodigoInternoProduto}";

                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sqlCotacaoForn, false);
                }
            }
            catch (Exception ex)
            {
                // The failure is logged with this method's identity, then rethrown to the caller.
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }

            return true;
        }
    }

    /// <summary>
    /// Pagination block of the API response; it is only copied into Content, and nothing in
    /// CotacaoPreco reads it to request further pages.
    /// </summary>
    [DataContract]
    public class Paginacao
    {
        [DataMember(Name = "pageIndex")]
        public Int32 PageIndex { get; set; }

        [DataMember(Name = "pageSize")]
        public Int32 PageSize { get; set; }

        [DataMember(Name = "totalCountCurrentPage")]
        public Int32 TotalCountCurrentPage { get; set; }

        [DataMember(Name = "totalCount")]
        public Int32 TotalCount { get; set; }

        [DataMember(Name = "totalPages")]
        public Int32 TotalPages { get; set; }

        [DataMember(Name = "indexFrom")]
        public Int32 IndexFrom { get; set; }

        [DataMember(Name = "hasPreviousPage")]
        public Boolean HasPreviousPage { get; set; }

        [DataMember(Name = "hasNextPage")]
        public Boolean HasNextPage { get; set; }
    }

    [DataContract]
    public class Content
    {
        [DataMember(Name = "items")]
        public List<Itens> Itens { get; set; }

        [DataMember(Name = "pagination")]
        public Paginacao Paginacao { get; set; }
    }

    /// <summary>
    /// One row from PendentesConsultaPrecoSGWeb: cnpjEmpresa and numeroCotacao feed the API query,
    /// and codigoEmpresa is the local company code that AtualizarPreco needs.
    /// </summary>
    public class CotacaoPendente
    {
        public String cnpjEmpresa { get; set; }
        public Int32 codigoEmpresa { get; set; }
        public Int32 numeroCotacao { get; set; }
    }
}
