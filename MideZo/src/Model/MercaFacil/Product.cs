/*
 * Loads the active products of one branch from the database and sends them to MercaFacil as a
 * single JSON batch. RecuperaProdutos joins the product tables with an optional family table and
 * maps each row to a Product. Exportar calls it only when the branch is configured, then
 * serializes the ProdutoMercaFacil wrapper, posts it to the product endpoint and logs the request
 * and response. Newtonsoft honours the DataContract attributes, so only the DataMember properties
 * are sent, under the snake_case names given.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using LinearMonitorCommons.DB;
using ZenriVan.DatabaseLoggers;
using MideZo.Interfaces.Mercafacil;
using Newtonsoft.Json;

namespace MideZo.Model.MercaFacil
{
    [DataContract]
    public class Product
    {
        [DataMember(Name = "sku")]
        public string Sku { get; set; }

        [DataMember(Name = "ean")]
        public string Ean { get; set; }

        [DataMember(Name = "product_name")]
        public string ProductName { get; set; }

        [DataMember(Name = "unit_type")]
        public string UnitType { get; set; }

        /// <summary>
        /// RecuperaProdutos puts at most one entry here: the family description, or nothing when
        /// the product has no family.
        /// </summary>
        [DataMember(Name = "category_branch")]
        public IList<string> CategoryBranch { get; set; }
    }

    [DataContract]
    public class ProdutoMercaFacil : IExportacaoProdutoService
    {
        [DataMember(Name = "products")]
        public IList<Product> Products { get; set; }

        public static ProdutoMercaFacil RecuperaProdutos(int filial)
        {
            // The list starts empty, so a branch with no active products serializes as "products":
            // [] and not null.
            var produtos = new ProdutoMercaFacil { Products = new List<Product>() };
            // The branch number goes into the es1 join. Because es1a is joined by code, a product
            // with several es1a rows yields one Product per row, all with the same sku.
            var sql = String.Format(@"select es1p.es1_cod as sku, es1a.es1_codbarra as ean, es1p.es1_desc as product_name, 
                          es1a.es1_umvenda as unit_type, sf.tab_desc as category_branch
                          from es1p inner join es1a on es1a.es1_cod = es1p.es1_cod 
                          inner join es1 on es1.es1_cod = es1p.es1_cod and es1.es1_empresa = {0} 
                          left join st_familia sf on es1p.es1_familia = sf.tab_cod 
                          where es1.es1_ativo = 1", filial);

            using (var conn = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(sql, conn))
            {
                while (reader.Read())
                {
                    var produto = new Product();
                    // GetString expects non-null text in these columns. Only category_branch is
                    // checked for null, because its value comes from the left join.
                    produto.Sku = reader.GetString(reader.GetOrdinal("sku"));
                    produto.Ean = reader.GetString(reader.GetOrdinal("ean"));
                    produto.ProductName = reader.GetString(reader.GetOrdinal("product_name"));
                    produto.UnitType = reader.GetString(reader.GetOrdinal("unit_type"));
                    List<string> category = new List<string>();
                    if (!reader.IsDBNull(reader.GetOrdinal("category_branch")))
                    {
                        category.Add(reader.GetString(reader.GetOrdinal("category_branch")));
                    }
                    produto.CategoryBranch = category;
                    produtos.Products.Add(produto);
                }
            }

            return produtos;
        }

        /// <summary>
        /// The result is true whether or not the branch is configured and whatever the HTTP
        /// response.
        /// </summary>
        public bool Exportar(Integracao integracao, MelroNiaMonitorRealTimeLogger realTimeLogger)
        {
            if (Integracao.MercaFacilConfigurado(integracao.Filial))
            {
                var produtoMercaFacil = RecuperaProdutos(integracao.Filial);
                var json = JsonConvert.SerializeObject(produtoMercaFacil);
                var response = Http.Post(Http.BaseUrl + EndPoint.PRODUTO, json, integracao.Filial);
                LogHttp.RegistrarLogEnvio(response, json, LogHttp.IntegracaoMercaFacil.Produto);
            }
            return true;
        }
    }
}
