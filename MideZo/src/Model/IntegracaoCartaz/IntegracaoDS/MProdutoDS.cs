/*
 * Describes one product in a JSON request body; System.Text.Json attributes give each property its
 * snake_case name.
 */
using System;
using System.Text.Json.Serialization;

namespace MideZo.Model.IntegracaoCartaz.IntegracaoDS
{
    public class MProdutoDS
    {
        [JsonPropertyName("nome_produto")]
        public string Nome_Produto { get; set; }

        [JsonPropertyName("preco_original")]
        public decimal Preco_Original { get; set; }

        [JsonPropertyName("preco_dois")]
        public decimal Preco_Dois { get; set; }

        /// <summary>
        /// Defaults to empty so that an unset image is serialized as an empty string instead of
        /// null.
        /// </summary>
        [JsonPropertyName("imagem_produto")]
        public string Imagem_Produto { get; set; } = String.Empty;
        /// <summary>
        /// preco_unico is sent unless another commercial dynamic is assigned.
        /// </summary>
        [JsonPropertyName("dinamica_comercial")]
        public string Dinamica_Comercial { get; set; } = "preco_unico";
    }
}
