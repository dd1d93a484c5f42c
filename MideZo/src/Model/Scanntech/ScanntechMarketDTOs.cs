/*
 * Shapes for reading a market response with System.Text.Json. Each market carries its id and a
 * list of stores, and each store is identified by company id, store id, Gid and Tin.
 */
using System.Text.Json.Serialization;
using System.Collections.Generic;

namespace MideZo.Model.Scanntech
{
    public class MScanntechMarketResponseDTO
    {
        [JsonPropertyName("marketId")]
        public string MarketId { get; set; }
        [JsonPropertyName("stores")]
        public List<MScanntechStoreDTO> Stores { get; set; }
    }
    public class MScanntechStoreDTO
    {
        [JsonPropertyName("companyId")]
        public long CompanyId { get; set; }
        [JsonPropertyName("storeId")]
        public long StoreId { get; set; }
        [JsonPropertyName("gid")]
        public string Gid { get; set; }
        [JsonPropertyName("tin")]
        public string Tin { get; set; }
    }
}
