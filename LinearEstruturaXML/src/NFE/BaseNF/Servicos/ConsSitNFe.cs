using System.Collections.Generic;
using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF.Protocolo;
using LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe
{
    /// <summary>Consulta da situação da NF-e pela chave (NFeConsultaProtocolo4).</summary>
    [XmlRoot("consSitNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class consSitNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string xServ { get; set; }
        public string chNFe { get; set; }
    }

    [XmlRoot("retConsSitNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retConsSitNFe
    {
        public retConsSitNFe()
        {
            protNFe = new protNFe();
        }

        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }
        public string cUF { get; set; }
        public string dhRecbto { get; set; }
        public string chNFe { get; set; }
        public protNFe protNFe { get; set; }

        [XmlElement("procEventoNFe")]
        public List<procEventoNFe> procEventoNFe { get; set; }
    }
}
