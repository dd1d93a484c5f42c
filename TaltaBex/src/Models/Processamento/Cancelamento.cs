/*
 * Carries one cancellation's data: store number, access key, XML text, status code and message,
 * and two protocol numbers.
 */
namespace TaltaBex.Models.Processamento
{
    public class Cancelamento
    {
        public int Loja { get; set; }
        public string ChaveNFCe { get; set; }
        public string XmlBlob { get; set; }
        public string Xmotivo { get; set; }
        public int Cstat { get; set; }
        public string ProtCancelamento { get; set; }
        public string ProtTransacao { get; set; }
    }
}
