using System.Collections.Generic;
using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes;

namespace LinearEstruturaXML.NFE.BaseNF.Informacoes
{
    /// <summary>Informações da NF-e/NFC-e (grupo infNFe do leiaute 4.00).</summary>
    [XmlRoot("infNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        [XmlAttribute]
        public string Id { get; set; }

        public ide ide { get; set; }
        public emit emit { get; set; }
        public dest dest { get; set; }

        [XmlElement("det")]
        public List<det> det { get; set; }

        public total total { get; set; }
        public pag pag { get; set; }
        public infAdic infAdic { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ide
    {
        public string mod { get; set; }
        public string serie { get; set; }
        public string nNF { get; set; }
        public string dhEmi { get; set; }
        public string dEmi { get; set; }
        public string tpEmis { get; set; }
        public string verProc { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class emit
    {
        public string CNPJ { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class dest
    {
        public string CNPJ { get; set; }
        public string CPF { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class total
    {
        public ICMSTot ICMSTot { get; set; }
        public IBSCBSTot IBSCBSTot { get; set; }
        public decimal vNFTot { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSTot
    {
        public decimal vBC { get; set; }
        public decimal vICMS { get; set; }
        public decimal vICMSDeson { get; set; }
        public decimal? vFCP { get; set; }
        public decimal vProd { get; set; }
        public decimal vFrete { get; set; }
        public decimal vSeg { get; set; }
        public decimal vDesc { get; set; }
        public decimal vPIS { get; set; }
        public decimal vCOFINS { get; set; }
        public decimal vOutro { get; set; }
        public decimal vNF { get; set; }

        public bool ShouldSerializevFCP() => vFCP.HasValue;
    }

    /// <summary>Totais do IBS e da CBS (reforma tributária). Os valores do IBS lidos pelo
    /// programa (vIBSUF, vIBSMun, vTotIBS) ficam no grupo gIBS.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class IBSCBSTot
    {
        public decimal vBCIBSCBS { get; set; }
        public gIBSTot gIBS { get; set; }
        public gCBSTot gCBS { get; set; }

        [XmlIgnore]
        public decimal vIBSUF => gIBS?.gIBSUF?.vIBSUF ?? 0m;
        [XmlIgnore]
        public decimal vIBSMun => gIBS?.gIBSMun?.vIBSMun ?? 0m;
        [XmlIgnore]
        public decimal vTotIBS => gIBS?.vIBS ?? 0m;
        [XmlIgnore]
        public decimal vCBS => gCBS?.vCBS ?? 0m;
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSTot
    {
        public gIBSUFTot gIBSUF { get; set; }
        public gIBSMunTot gIBSMun { get; set; }
        public decimal vIBS { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSUFTot
    {
        public decimal vIBSUF { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSMunTot
    {
        public decimal vIBSMun { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gCBSTot
    {
        public decimal vCBS { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class pag
    {
        [XmlElement("detPag")]
        public List<detPag> detPag { get; set; }

        public decimal vTroco { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class detPag
    {
        public string indPag { get; set; }
        public decimal vPag { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infAdic
    {
        public string infCpl { get; set; }
    }
}
