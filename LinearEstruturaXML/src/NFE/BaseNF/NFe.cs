using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF.Informacoes;
using LinearEstruturaXML.NFE.BaseNF.Protocolo;

namespace LinearEstruturaXML.NFE.BaseNF
{
    /// <summary>NF-e/NFC-e (modelos 55 e 65), leiaute 4.00.</summary>
    [XmlRoot("NFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class NFe
    {
        public infNFe infNFe { get; set; }
    }

    /// <summary>NF-e processada: a nota com o seu protocolo de autorização.</summary>
    [XmlRoot("nfeProc", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class nfeProc
    {
        [XmlAttribute]
        public string versao { get; set; }

        public NFe NFe { get; set; }
        public protNFe protNFe { get; set; }
    }
}
