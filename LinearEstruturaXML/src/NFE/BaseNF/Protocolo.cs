using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Protocolo
{
    /// <summary>Protocolo de autorização da NF-e (protNFe).</summary>
    [XmlRoot("protNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class protNFe
    {
        public protNFe()
        {
            infProt = new infProt();
        }

        [XmlAttribute]
        public string versao { get; set; }

        public infProt infProt { get; set; }
    }

    [XmlRoot("infProt", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infProt
    {
        [XmlAttribute]
        public string Id { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string chNFe { get; set; }
        public string dhRecbto { get; set; }
        public string nProt { get; set; }
        public string digVal { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }
    }
}
