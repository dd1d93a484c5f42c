using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.Tributacao;

namespace LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes
{
    /// <summary>Detalhamento de um item da NF-e (grupo det).</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class det
    {
        [XmlAttribute]
        public string nItem { get; set; }

        public prod prod { get; set; }
        public imposto imposto { get; set; }
        public decimal vItem { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class prod
    {
        public string cProd { get; set; }
        public string cEAN { get; set; }
        public string NCM { get; set; }
        public string CEST { get; set; }
        public string CFOP { get; set; }
        public string uCom { get; set; }
        public decimal qCom { get; set; }
        public decimal vUnCom { get; set; }
        public decimal vProd { get; set; }
        public decimal vFrete { get; set; }
        public decimal vDesc { get; set; }
        public decimal vOutro { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class imposto
    {
        public ICMS ICMS { get; set; }
        public IBSCBS IBSCBS { get; set; }
    }
}
