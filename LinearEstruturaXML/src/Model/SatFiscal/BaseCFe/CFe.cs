using System.Collections.Generic;
using System.Xml.Serialization;
using LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes;

namespace LinearEstruturaXML.Model.SatFiscal.BaseCFe
{
    /// <summary>CF-e SAT emitido, como o programa o guarda (CFe dentro de CFeProc). O leiaute do
    /// CF-e não tem namespace.</summary>
    [XmlRoot("CFeProc")]
    public class CFeProc
    {
        public CFe CFe { get; set; }
    }

    [XmlRoot("CFe")]
    public class CFe
    {
        public infCFe infCFe { get; set; }
    }

    public class infCFe
    {
        [XmlAttribute]
        public string versao { get; set; }
        [XmlAttribute]
        public string Id { get; set; }

        public ide ide { get; set; }
        public emit emit { get; set; }

        [XmlElement("det")]
        public List<det> det { get; set; }

        public total total { get; set; }
    }

    /// <summary>CF-e SAT de cancelamento.</summary>
    [XmlRoot("CFeCanc")]
    public class CFeCanc
    {
        public infCFeCanc infCFe { get; set; }
    }

    public class infCFeCanc
    {
        [XmlAttribute]
        public string Id { get; set; }
        [XmlAttribute]
        public string chCanc { get; set; }

        public ide ide { get; set; }
        public emit emit { get; set; }
    }

    public class ide
    {
        public string mod { get; set; }
        public string nserieSAT { get; set; }
        public string nCFe { get; set; }
        public string dEmi { get; set; }
    }

    public class emit
    {
        public string CNPJ { get; set; }
    }

    public class total
    {
        public ICMSTot ICMSTot { get; set; }
        public decimal vCFe { get; set; }
        public IBSCBSTot IBSCBSTot { get; set; }
        public decimal vNFTot { get; set; }
    }

    public class ICMSTot
    {
        public decimal vICMS { get; set; }
        public decimal vProd { get; set; }
        public decimal vDesc { get; set; }
        public decimal vPIS { get; set; }
        public decimal vCOFINS { get; set; }
        public decimal vOutro { get; set; }
    }

    public class IBSCBSTot
    {
        public decimal vBCIBSCBS { get; set; }
        public gIBSTot gIBS { get; set; }
        public gCBSTot gCBS { get; set; }
    }

    public class gIBSTot
    {
        public gIBSUFTot gIBSUF { get; set; }
        public gIBSMunTot gIBSMun { get; set; }
        public decimal vIBS { get; set; }
    }

    public class gIBSUFTot
    {
        public decimal vIBSUF { get; set; }
    }

    public class gIBSMunTot
    {
        public decimal vIBSMun { get; set; }
    }

    public class gCBSTot
    {
        public decimal vCBS { get; set; }
    }
}
