using System.Runtime.Serialization;
namespace ZenriVan.Models.SmartTEF
{
    /// <summary>
    /// Representa uma transacao de cartão feita na integração SmartTef. 
    /// </summary>
    [DataContract]
    public class TransacaoSmartTEF
    {        
        /// <summary>
        /// Código da filial.
        /// </summary>
        [DataMember]
        public int Filial { get; set; }

        /// <summary>
        /// Número do cupom.
        /// </summary>
        [DataMember]
        public string Cupom { get; set; }

        /// <summary>
        /// Caixa onde o cupom foi gerado.
        /// </summary>
        [DataMember]
        public string Caixa { get; set; }

        /// <summary>
        /// Valor total da venda.
        /// </summary>
        [DataMember]
        public string ValorTotalVenda { get; set; }

        /// <summary>
        /// Status da transação (1 – Cupom (Venda)).
        /// </summary>
        [DataMember]
        public int StatusTransacao { get; set; }

        /// <summary>
        /// Flag para indicar se a transação está sendo cancelada.
        /// </summary>
        [DataMember]
        public bool CancelarTransacao { get; set; }

        /// <summary>
        /// Data da venda. Formato : yyyyMMdd.
        /// </summary>
        [DataMember]
        public string Data { get; set; }

        /// <summary>
        /// Operador do sistema que gerou o cupom ou fez o cancelamento.
        /// </summary>
        [DataMember]
        public string Operador { get; set; }
    }
}
