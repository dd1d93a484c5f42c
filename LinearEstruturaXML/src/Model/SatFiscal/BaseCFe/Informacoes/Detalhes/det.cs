using System.Xml.Serialization;
using LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes.Tributacao;

namespace LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes
{
    /// <summary>Item do CF-e SAT.</summary>
    public class det
    {
        [XmlAttribute]
        public string nItem { get; set; }

        public prod prod { get; set; }
        public imposto imposto { get; set; }
        public decimal vItem { get; set; }
    }

    public class prod
    {
        public string cProd { get; set; }
        public string cEAN { get; set; }
        public string NCM { get; set; }
        public string CEST { get; set; }
        public string CFOP { get; set; }
        public string uCom { get; set; }
        public decimal qCom { get; set; }
        public decimal vProd { get; set; }
        public decimal vDesc { get; set; }
        public decimal vOutro { get; set; }
        public decimal vRatDesc { get; set; }
        public decimal vRatAcr { get; set; }
    }

    public class imposto
    {
        public ICMS ICMS { get; set; }
        public IBSCBS IBSCBS { get; set; }
    }
}
