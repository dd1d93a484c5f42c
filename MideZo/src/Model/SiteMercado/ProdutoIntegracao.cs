/*
 * Queue-driven product sync with a remote store service. RecuperaDados reads a branch's queued
 * products that have no error flag. Each must be active, enabled for the virtual store and hold
 * stock above zero. The rows are joined with their names, price and any promotion valid today, and
 * become ProdutoIntegracao items. Each item keeps the queue row's Id and a store id found by its
 * branch's CNPJ. Integrar posts a JSON body to the product endpoint and logs the exchange.
 * ExcluirDaFila deletes the queue row of an item by that Id, and RegistrarErro flags it. Store ids
 * sit in a static cache shared by all calls.
 */
using MideZo.Model.SiteMercado;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.SiteMercado
{
    public class ProdutoIntegracao : BaseModel
    {
        /// <summary>
        /// Identificador da loja
        /// </summary>
        [DataMember(Name = "idLoja")]
        public int IdLoja { get; set; }
        /// <summary>
        /// Nome do departamento do produto
        /// </summary>
        [DataMember(Name = "departamento")]
        public string Departamento { get; set; }
        /// <summary>
        /// Nome da categoria do produto
        /// </summary>
        [DataMember(Name = "categoria")]
        public string Categoria { get; set; }
        /// <summary>
        /// Nome da subcategoria do produto
        /// </summary>
        [DataMember(Name = "subCategoria")]
        public string SubCategoria { get; set; }
        /// <summary>
        /// Nome de uma marca
        /// </summary>
        [DataMember(Name = "marca")]
        public string Marca { get; set; }
        /// <summary>
        /// Unidade (UN, PÇ, CX)
        /// </summary>
        [DataMember(Name = "unidade")]
        public string Unidade { get; set; }
        /// <summary>
        /// Peso do produto, caso informado tem que ser maior do que zero
        /// </summary>
        [DataMember(Name = "volume")]
        public string Volume { get; set; }
        /// <summary>
        /// Código de barra
        /// </summary>
        [DataMember(Name = "codigoBarra")]
        public string CodigoBarra { get; set; }
        /// <summary>
        /// Nome do produto
        /// </summary>
        [DataMember(Name = "nome")]
        public string Nome { get; set; }
        /// <summary>
        /// Preço de venda
        /// </summary>
        [DataMember(Name = "valor")]
        public decimal Valor { get; set; }
        /// <summary>
        /// Preço promoção
        /// </summary>
        [DataMember(Name = "valorPromocao")]
        public decimal ValorPromocao { get; set; }
        /// <summary>
        /// Preço no atacado
        /// </summary>
        [DataMember(Name = "valorAtacado")]
        public decimal ValorAtacado { get; set; }
        /// <summary>
        /// Preço de compra
        /// </summary>
        [DataMember(Name = "valorCompra")]
        public decimal ValorCompra { get; set; }
        /// <summary>
        /// Qunatidade em estoque do produto, caso informado tem que ser maior que zero.
        /// </summary>
        [DataMember(Name = "quantidadeEstoqueAtual")]
        public decimal QuantidadeEstoqueAtual { get; set; }
        /// <summary>
        /// Quantidade minima em estoque do produto
        /// </summary>
        [DataMember(Name = "quantidadeEstoqueMinimo")]
        public decimal QuantidadeEstoqueMinimo { get; set; }
        /// <summary>
        /// Quantidade do produto para atacado
        /// </summary>
        [DataMember(Name = "quantidadeAtacado")]
        public int QuantidadeAtacado { get; set; }
        /// <summary>
        /// Descrição do produto
        /// </summary>
        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }
        /// <summary>
        /// Sinaliza se o produto está ativo: true/false
        /// </summary>
        [DataMember(Name = "ativo")]
        public bool Ativo { get; set; }
        /// <summary>
        /// Plu é o sku do produto
        /// </summary>
        [DataMember(Name = "plu")]
        public string Plu { get; set; }
        /// <summary>
        /// Sinaliza se o produto tem validade proxima: true/false
        /// </summary>
        [DataMember(Name = "validadeProxima")]
        public bool ValidadeProxima { get; set; }

        /// <summary>
        /// NomeTabela aims the queue operations below (ExcluirDaFila, RegistrarErro) at the product
        /// queue table.
        /// </summary>
        public ProdutoIntegracao()
        {
            NomeTabela = "integracao_sitemercado_produtointegracao";
            IdAutoIncrement = false;
        }

        /// <summary>
        /// Cache from CNPJ to remote store id. It is static, so it lasts across calls and
        /// instances, and nothing in this class removes entries.
        /// </summary>
        static Dictionary<string, int> idLojas = new Dictionary<string, int>();

        /// <summary>
        /// Recupera a lista de produtos para ser integrada com o Site Mercado
        /// </summary>
        /// <param name="filial_"></param>
        /// <returns></returns>
        public static List<ProdutoIntegracao> RecuperaDados(int filial_)
        {
            List<ProdutoIntegracao> itens = new List<ProdutoIntegracao>();
            // The branch number is interpolated as an int. Products lacking a familia,
            // departamento or secao match are dropped by the inner joins. The promotion join keeps
            // only active es1b rows with cod_finalizadora 0 and tipo 0 for this branch whose date
            // range contains today. valorpromocao is that row's es1_valor when above zero and
            // otherwise 0, so a product with no current promotion gets 0. Marca and descricao are
            // fixed to '' and the volume, wholesale, purchase and minimum columns to 0.
            string sql = $@"select
            i.id,
            coalesce(st_familia.tab_desc, '') as departamento,
            coalesce(st_departamento.tab_desc, '') as categoria,
            coalesce(st_secao.tab_desc, '') as subcategoria,
            '' as marca,
            coalesce(es1.es1_um, '') as unidade, 
            0 as volume,
            coalesce(es1p.es1_codbarra, '') as codigo_barra,
            coalesce(es1p.es1_desc, '') as nome,
            coalesce(es1.es1_prvarejo, 0) as valor, 
            if ((coalesce(es1b.es1_valor, 0) > 0),coalesce(es1b.es1_valor, 0),0) as valorpromocao,
            0 as valoratacado, 
            0 as valorcompra, 
            coalesce(es1.es2_qatu, 0) as quantidadeestoqueatual, 
            0 as quantidadeestoqueminimo, 
            0 as quantidadeatacado,
            '' as descricao, 
            if (coalesce(es1.es1_ativo, 0) = 1, true, false) ativo,
            coalesce(es1.es1_cod, 0) as plu, false as validadeproxima,
            empresa.emp_cgc
            from es1p
            inner join es1 on es1.es1_cod = es1p.es1_cod
            inner join integracao_sitemercado_produtointegracao i on i.es1_cod = es1.es1_cod  and i.es1_empresa = es1.es1_empresa and i.possui_erro=0
            inner join st_familia on es1p.es1_familia = st_familia.tab_cod
            inner join st_departamento on es1p.es1_departamento = st_departamento.tab_cod
            inner join st_secao on es1p.es1_secao = st_secao.tab_cod
            inner join empresa on empresa.emp_codigo = es1.es1_empresa
            left join es1b on(es1.es1_cod = es1b.es1_cod) and(es1.es1_empresa = es1b.es1_empresa) and(es1b.cod_finalizadora = 0) and(curdate() between es1b.es1_dtini and es1b.es1_dtfim) and(es1b.es1_empresa = {filial_}) and(es1b.tipo = 0) and(es1b.es1b_ativo = 1)
            where(es1.es1_empresa ={filial_}) and(es1.es1_ativo = 1) and(es1.es1_lojavirtual = 1) AND (es1.es2_qatu > 0)";
            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, conn))
                    {
                        while (dr.Read())
                        {
                            // Id comes from the queue row, not the product, so the later delete
                            // and error update hit that row. The first row of a CNPJ not yet
                            // cached triggers an HTTP call while the reader is still open.
                            ProdutoIntegracao item = new ProdutoIntegracao
                            {
                                Id = dr.GetInt32(dr.GetOrdinal("id")),
                                IdLoja = RecuperaLoja(dr.GetString(dr.GetOrdinal("emp_cgc"))),
                                Departamento = dr.GetString(dr.GetOrdinal("departamento")),
                                Categoria = dr.GetString(dr.GetOrdinal("categoria")),
                                SubCategoria = dr.GetString(dr.GetOrdinal("subcategoria")),
                                Marca = dr.GetString(dr.GetOrdinal("marca")),
                                Unidade = dr.GetString(dr.GetOrdinal("unidade")),
                                Volume = dr.GetString(dr.GetOrdinal("volume")),
                                CodigoBarra = dr.GetString(dr.GetOrdinal("codigo_barra")),
                                Nome = dr.GetString(dr.GetOrdinal("nome")),
                                Valor = dr.GetDecimal(dr.GetOrdinal("valor")),
                                ValorPromocao = dr.GetDecimal(dr.GetOrdinal("valorpromocao")),
                                ValorAtacado = dr.GetDecimal(dr.GetOrdinal("valoratacado")),
                                ValorCompra = dr.GetDecimal(dr.GetOrdinal("valorcompra")),
                                QuantidadeEstoqueAtual = dr.GetDecimal(dr.GetOrdinal("quantidadeestoqueatual")),
                                QuantidadeEstoqueMinimo = dr.GetDecimal(dr.GetOrdinal("quantidadeestoqueminimo")),
                                QuantidadeAtacado = dr.GetInt32(dr.GetOrdinal("quantidadeatacado")),
                                Descricao = dr.GetString(dr.GetOrdinal("descricao")),
                                Ativo = dr.GetBoolean(dr.GetOrdinal("ativo")),
                                Plu = dr.GetString(dr.GetOrdinal("plu")),
                                ValidadeProxima = dr.GetBoolean(dr.GetOrdinal("validadeproxima"))
                            };
                            itens.Add(item);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
            return itens;
        }

        /// <summary>
        /// Integra o produto com Site Mercado
        /// </summary>
        /// <returns></returns>
        public static HttpResponseMessage Integrar(string json)
        {
            try
            {
                // The response is logged and returned for any status; judging success is left to
                // the caller.
                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}{EndPoint.PRODUTO}", json, true);

                LogHttp.EscreverLogRequisicao(json,response);

                return response;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Exclui o próprio registro da fila de processamento
        /// </summary>
        public void ExcluirDaFila()
        {
            try
            {
                // Removes only this item's queue row, matched by the Id read in RecuperaDados.
                ExecutaQuery($"delete from {NomeTabela} where id = {Id}");
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Registra o erro do retorno da requisição Http
        /// </summary>
        /// <param name="response"></param>
        public void RegistrarErro(HttpResponseMessage response)
        {
            try
            {
                // In the error text, single quotes become '*' and newlines become spaces so it
                // stays one quoted SQL literal: "can't\nsave" is stored as "can*t save". The
                // status code, request URI and verb come from the response's RequestMessage.
                ExecutaQuery(
                    $"update {NomeTabela}" +
                    $" set possui_erro = 1,"+
                    $" mensagem_erro = '{response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n',' ')}',"+
                    $" data_hora_erro = '{Helper.FormataData(DateTime.Now,2)}',"+
                    $" http_codigo_retorno = {(int)response.StatusCode},"+
                    $" uri_erro = '{response.RequestMessage.RequestUri.AbsoluteUri }',"+
                    $" verbo_http_erro = '{response.RequestMessage.Method}'"+
                    $" where id = {Id}");
            }
            catch (Exception ex)
            {
                throw;
            }
        }


        /// <summary>
        /// On a cache miss the id is fetched and stored. If the fetch throws, nothing is cached and
        /// the next call tries again. For example, two products of one CNPJ cost one fetch.
        /// </summary>
        static int RecuperaLoja(string cnpj)
        {
            try
            {
                int idLoja; 
                if (!idLojas.TryGetValue(cnpj, out idLoja))
                {
                    idLoja = RecuperaIdLoja(cnpj);
                    idLojas.Add(cnpj, idLoja);
                }
                return idLoja;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Fetches the whole store list and keeps entries whose cnpj equals the given string
        /// exactly, so both must use the same format. The first match's id is returned and no match
        /// throws. Each uncached CNPJ repeats the full fetch.
        /// </summary>
        static int RecuperaIdLoja(string cnpj)
        {
            try
            {
                //Recuperar loja cadastrada
                HttpResponseMessage response = Http.Get($"{Http.BaseUrl}{EndPoint.LOJA}");
                List<Loja> lojas = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Loja>>(response.Content.ReadAsStringAsync().Result);
                lojas = lojas.Where(x => x.Cnpj == cnpj).ToList();

                if (lojas.Count > 0)
                {
                    return lojas.First().Id;
                }
                else
                {
                    throw new Exception("Para o client_id e client_secret cadastrado, não foi encontrada nenhuma loja cujo CNPJ exista no cadastro de empresas do DorvaTro");
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }



    }

    /// <summary>
    /// Only the id and cnpj fields of the store list JSON are read; the CNPJ is matched against
    /// emp_cgc.
    /// </summary>
    [DataContract]
    public class Loja
    {
        [DataMember(Name="id")]
        public int Id { get; set; }

        [DataMember(Name = "cnpj")]
        public string Cnpj { get; set; }

    }
}
