/*
 * Turns poster items into the DS request model and posts it as JSON, returning the redirect URL
 * from the reply. Building the payload only copies fields: each item becomes a product with its
 * description, original price and promotional price. Sending serializes that request, posts it to
 * the given endpoint and throws with the status code and body when the reply isn't a success.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using MideZo.Interfaces.IntegracaoCartaz.IntegracaoDS;
using MideZo.Model.IntegracaoCartaz;
using MideZo.Model.IntegracaoCartaz.IntegracaoDS;

namespace MideZo.Services.IntegracaoCartaz.IntegracaoDS
{
    public class IntegracaoDsService : IIntegracaoDSService
    {
        /// <summary>
        /// The optional email, company name and CNPJ default to empty strings and are copied into
        /// the request unchanged.
        /// </summary>
        public MRequestDS MontarObjetoPayload(long codigoUsuario, long codigoEmpresa, int codTipoCartaz, List<MIntegracaoCartazItens> produtos, string tituloCartaz, string email = "", string nomeEmpresa = "", string cnpj = "")
        {
            var listaProdutosCartaz = produtos
                .Select(produto => new MProdutoDS
                {
                    Nome_Produto = produto.Descricao_Produto,
                    Preco_Original = produto.Valor,
                    Preco_Dois = produto.Valor_Promocional,
                })
                .ToList();

            return new MRequestDS
            {
                UserId = codigoUsuario,
                CompanyId = codigoEmpresa,
                Email = email,
                CompanyName = nomeEmpresa,
                Cnpj = cnpj,
                FormatId = codTipoCartaz,
                Produtos = listaProdutosCartaz,
            };
        }

        public async Task<string> ProcessarEnvioAsync(MRequestDS payload, string endPoint)
        {
            using HttpClient httpClient = new HttpClient();

            httpClient.DefaultRequestHeaders.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"));
                
            var json = JsonSerializer.Serialize(payload);

            var content = new StringContent(json, Encoding.UTF8, "application/json");

            // ConfigureAwait(false) lets the continuation resume without the caller's
            // synchronization context.
            var response = await httpClient.PostAsync(endPoint, content).ConfigureAwait(false);

            if (response.IsSuccessStatusCode)
            {
                var responseString = await response.Content.ReadAsStringAsync();
                var responseObj = JsonSerializer.Deserialize<MResponseDS>(responseString);

                // Only redirect_url is taken from the deserialized reply.
                return responseObj.redirect_url;
            }

            var errorResponse = await response.Content.ReadAsStringAsync();
            // A non-success status becomes a plain Exception carrying the numeric status and the
            // raw body, e.g. "Status: 400. Retorno: …".
            throw new Exception($"Erro na integração com DS Cartaz. Status: {(int)response.StatusCode}. Retorno: {errorResponse}");
        }
    }
}
