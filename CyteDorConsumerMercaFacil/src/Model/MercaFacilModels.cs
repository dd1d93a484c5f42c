using System.Collections.Generic;
using Newtonsoft.Json;

namespace CyteDor.Entities.Integracao
{
    /// <summary>
    /// The integration row (integracao table) a Mercafacil transaction belongs to.
    /// </summary>
    public class DadosIntegracaoCore
    {
        public int Filial { get; set; }
        public string NomeIntegracao { get; set; }
        public string Versao { get; set; }
    }
}

namespace CyteDor.Model.MercaFacil
{
    /// <summary>
    /// Data that opens a Mercafacil transaction at the till.
    /// </summary>
    public class ListIniciaTransacao
    {
        public string NumCPF { get; set; }
        public string Telefone { get; set; }
        public int Filial { get; set; }
        public string VersaoPDV { get; set; }
        public int Caixa { get; set; }
        public long NumRV { get; set; }
    }

    /// <summary>
    /// An answer to a platform message (its id, the button tag and the typed input).
    /// </summary>
    public class MensageriaRequest
    {
        public string Id { get; set; }
        public string Tag { get; set; }
        public string Input { get; set; }
    }

    /// <summary>
    /// Platform messaging reply: the transaction id and the message to show at the till.
    /// </summary>
    public class MensageriaResponse
    {
        [JsonProperty("transaction_id")]
        public string Transaction_id { get; set; }
        [JsonProperty("message")]
        public Mensagem Message { get; set; }
        [JsonProperty("should_display_message")]
        public bool ShouldDisplayMessage { get; set; }
        [JsonProperty("requestId")]
        public string RequestId { get; set; }
    }

    public class Mensagem
    {
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("input")]
        public bool Input { get; set; }
    }

    /// <summary>
    /// Cart sent for pre-application of the discounts.
    /// </summary>
    public class Carrinho
    {
        public string Transaction_id { get; set; }
        public List<ItemCarrinho> Items { get; set; }
    }

    public class ItemCarrinho
    {
        public string CodigoBarras { get; set; }
        public decimal Quantidade { get; set; }
        public string Codigo { get; set; }
        public decimal Total { get; set; }
    }

    /// <summary>
    /// Discounts applied to the transaction.
    /// </summary>
    public class Resultado
    {
        [JsonProperty("loyalty")]
        public bool Loyalty { get; set; }
        [JsonProperty("items")]
        public List<ItemDesconto> Itens { get; set; }
        [JsonProperty("requestId")]
        public string RequestId { get; set; }
    }

    public class ItemDesconto
    {
        [JsonProperty("sku")]
        public string Codigo { get; set; }
        [JsonProperty("ean")]
        public string CodigoBarras { get; set; }
        [JsonProperty("discount_value")]
        public decimal Desconto { get; set; }
    }

    public class DescontoResponse
    {
        public Resultado Result { get; set; }
    }

    public class RespostaOK
    {
        [JsonProperty("msg")]
        public string Message { get; set; }
        [JsonProperty("success")]
        public bool Success { get; set; }
        [JsonProperty("complete")]
        public bool Complete { get; set; }
    }
}
