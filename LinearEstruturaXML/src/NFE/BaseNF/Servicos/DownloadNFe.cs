using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.DownloadNFe
{
    /// <summary>Pedido de download da NF-e (NfeDownloadNF).</summary>
    [XmlRoot("downloadNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class downloadNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string xServ { get; set; }
        public string CNPJ { get; set; }
        public string chNFe { get; set; }
    }

    [XmlRoot("retDownloadNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retDownloadNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string dhResp { get; set; }
    }
}
