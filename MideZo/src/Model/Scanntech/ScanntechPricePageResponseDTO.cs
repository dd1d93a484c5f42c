/*
 * Models one page of price results. Prices holds entries per market and barcode with their
 * statistics, and NextCursor carries the token for asking for the following page.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace MideZo.Model.Scanntech
{
    public class ScanntechPricePageResponseDTO
    {
        [JsonPropertyName("prices")]
        public List<MScanntechPriceResponseDTO> Prices { get; set; }

        /// <summary>
        /// Stays null when the JSON has no nextCursor key.
        /// </summary>
        [JsonPropertyName("nextCursor")]
        public string NextCursor { get; set; }
    } 

    public class MScanntechPriceResponseDTO
    {
        [JsonPropertyName("marketId")]
        public string MarketId { get; set; }
        [JsonPropertyName("barcode")]
        public string Barcode { get; set; }
        [JsonPropertyName("description")]
        public string Description { get; set; }
        [JsonPropertyName("stats")]
        public MScanntechStatsDTO Stats { get; set; }
    }

    public class MScanntechStatsDTO
    {
        /// <summary>
        /// A missing key leaves these decimals at 0. A JSON null in any of them makes
        /// System.Text.Json throw, because decimal is not nullable here.
        /// </summary>
        [JsonPropertyName("priceAvg")]
        public decimal PriceAvg { get; set; }
        [JsonPropertyName("priceMedian")]
        public decimal PriceMedian { get; set; }
        [JsonPropertyName("priceMin")]
        public decimal PriceMin { get; set; }
        [JsonPropertyName("priceMax")]
        public decimal PriceMax { get; set; }
        [JsonPropertyName("priceMode")]
        public decimal PriceMode { get; set; }
        [JsonPropertyName("quantityAvg")]
        public decimal QuantityAvg { get; set; }
    }
}
