/*
 * Shapes the JSON exchange with a poster service. MRequestDS carries the partner, user, company,
 * CNPJ and format identifiers plus the product list; MResponseDS receives a token and a redirect
 * URL.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace MideZo.Model.IntegracaoCartaz.IntegracaoDS
{
    public class MRequestDS
    {
        /// <summary>
        /// The string properties default to empty, and Partner to a fixed value, so they serialize
        /// with a value even when left unset. Produtos has no default and stays null until it is
        /// assigned.
        /// </summary>
        [JsonPropertyName("partner")]
        public string Partner { get; set; } = "linear-sistemas";

        [JsonPropertyName("userId")]
        public long UserId { get; set; }

        [JsonPropertyName("email")]
        public string Email { get; set; } = string.Empty;

        [JsonPropertyName("companyId")]
        public long CompanyId { get; set; }

        [JsonPropertyName("companyName")]
        public string CompanyName { get; set; } = string.Empty;

        [JsonPropertyName("cnpj")]
        public string Cnpj { get; set; } = string.Empty;

        [JsonPropertyName("formatId")]
        public int FormatId { get; set; }

        [JsonPropertyName("products")]
        public List<MProdutoDS> Produtos { get; set; }
    }

    public class MResponseDS
    {
        /// <summary>
        /// There are no JsonPropertyName attributes here, so the property names themselves must
        /// match the response keys.
        /// </summary>
        public string token { get; set; }
        public string redirect_url { get; set; }
    }
}
