using System.Runtime.Serialization;

namespace ZenriVan.Models.NpsFrenteDeLoja
{
    /// <summary>
    /// Classe que representa uma avaliação NPS feita no sistema FRENTE DE LOJA
    /// </summary>
    [DataContract]
    public class NpsFrenteDeLoja
    {
        /// <summary>
        /// GUID da avaliação feita via NPS no sistema FRENTE DE LOJA
        /// </summary>
        [DataMember]
        public string Guid { get; set; }

        /// <summary>
        /// Código da Loja do FRENTE DE LOJA onde a venda foi processada.
        /// </summary>
        [DataMember]
        public int Loja { get; set; }

        /// <summary>
        /// Data do cupom inserido no FRENTE DE LOJA que ocorreu a avaliação.
        /// </summary>
        [DataMember]
        public string Data { get; set; }

        /// <summary>
        /// Código do cupom inserido no FRENTE DE LOJA que ocorreu a avaliação.
        /// </summary>
        [DataMember]
        public string Cupom { get; set; }

        /// <summary>
        /// Caixa do cupom inserido no FRENTE DE LOJA que ocorreu a avaliação.
        /// </summary>
        [DataMember]
        public string Caixa { get; set; }

        /// <summary>
        /// Mensagem descriptiva do motivo que o cliente escolheu para dar a avaliação atribuida à alguma compra em sua vida.
        /// </summary>
        [DataMember]
        public string Descricao { get; set; }

        /// <summary>
        /// Pontuação informado pelo cliente - Valores fixos possíveis = 1,2,3,4,5.
        /// </summary>
        [DataMember]
        public int PontuacaoEscolhida { get; set; }

        /// <summary>
        /// Pontuação real obtida pela pontuação informada pelo cliente.
        /// </summary>
        [DataMember]
        public decimal PontuacaoNps { get; set; }

        /// <summary>
        /// Origem da avaliação NPS. Sistemas que chamam de origem WEB / TOTEM.
        /// </summary>
        [DataMember]
        public string NomeAplicacao { get; set; }
    }
}
