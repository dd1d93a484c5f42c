using System;
using System.Runtime.Serialization;

namespace MideZo.Model.SGWeb.Central
{
    /// <summary>
    /// One pending order entry from the platform. The same object is sent back unchanged to mark
    /// the entry as integrated.
    /// </summary>
    [DataContractAttribute]
    public class Itens
    {
        /// <summary>
        /// O cnpj da empresa, sem caracteres - obrigatório no ato da requisição
        /// </summary>
        [DataMember(Name = "cnpjEmpresa")]
        public string CnpjEmpresa { get; set; }

        /// <summary>
        /// Número da campanha retornado no ato de criação da negociação (central de negócios) - obrigatório no ato da requisição
        /// </summary>
        [DataMember(Name = "numeroCentral")]
        public int NumeroCentral { get; set; }

        /// <summary>
        /// O cnpj do cliente (associado), sem caracteres - obrigatório no ato da requisição
        /// </summary>
        [DataMember(Name = "cnpjCliente")]
        public string CnpjCliente { get; set; }

        /// <summary>
        /// Código interno do produto - obrigatório no ato da requisição
        /// </summary>
        [DataMember(Name = "codigoInternoProduto")]
        public int CodigoInternoProduto { get; set; }

        /// <summary>
        /// Quantidade total de cada Produto (considerando todas as condições de pagamento)
        /// </summary>
        [DataMember(Name = "quantidadeSolicitada", EmitDefaultValue = false)]
        public decimal? QuantidadeSolicitada { get; set; }

        /// <summary>
        /// Código da condição de pagamento no caso do pedido atual
        /// </summary>
        [DataMember(Name = "codigoCondicaoPagamento", EmitDefaultValue = false)]
        public string CodigoCondicaoPagamento { get; set; }

        /// <summary>
        /// Saves this entry into centralnegocios_quant using the resolved payment condition and the
        /// local item's prices. int.Parse throws when CodigoCondicaoPagamento is null or not
        /// numeric. Always returns true.
        /// </summary>
        public bool AtualizarQuantidade()
        {
            try
            {
                CentralNegociosCondicaoPagamento condicao = new CentralNegociosCondicaoPagamento();
                // The condition is resolved from central, product and requested quantity; its
                // Codigo becomes the item_fn4 key.
                condicao.Carregar(this.NumeroCentral, this.CodigoInternoProduto, this.QuantidadeSolicitada);
                
                CentralNegociosItem itemCentral = new CentralNegociosItem();
                // When the item row is missing, action type, freight and price stay 0.
                itemCentral.Carregar(this.CodigoInternoProduto, this.NumeroCentral);

                // Totals are packaging price times quantity, e.g. 30.00 × 4 = 120.00; a null
                // quantity gives null totals through lifted decimal multiplication.
                CentralNegociosItemQuantidade quantidade = new CentralNegociosItemQuantidade()
                {
                    CentralCodigo = this.NumeroCentral,
                    ClienteCodigo = Cliente.RecuperaCodigoPeloCNPJ(this.CnpjCliente),
                    ProdutoCodigoInterno = this.CodigoInternoProduto,
                    CentralNegociosCondicaoPagamentoId = condicao.Codigo,
                    QuantidadeFinal = this.QuantidadeSolicitada,
                    QuantidadeTemporaria = this.QuantidadeSolicitada,
                    QuantidadePedidoVenda = decimal.Zero,
                    CondicaoPagamentoCodigo = int.Parse(this.CodigoCondicaoPagamento),
                    TipoRetirada = itemCentral.TipoAcao,
                    ValorFrete = itemCentral.ValorFrete,
                    ValorProduto = itemCentral.PrecoEmbalagem,
                    ValorTotalFinal = itemCentral.PrecoEmbalagem * this.QuantidadeSolicitada,
                    ValorTotalTemporario = itemCentral.PrecoEmbalagem * this.QuantidadeSolicitada,
                    Status = 0
                };

                quantidade.Gravar();
            }
            catch (System.Exception)
            {
                throw;
            }

            return true;
        }
    }
}
