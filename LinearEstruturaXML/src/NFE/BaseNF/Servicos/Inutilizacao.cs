using System.Xml;
using System.Xml.Serialization;
using LinearEstruturaXML.NFE.Utils;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao
{
    /// <summary>Pedido de inutilização de numeração (NFeInutilizacao4).</summary>
    [XmlRoot("inutNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class InutNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public infInutEnv infInut { get; set; }

        [XmlAnyElement("Signature", Namespace = "http://www.w3.org/2000/09/xmldsig#")]
        public XmlElement Signature { get; set; }
    }

    [XmlRoot("infInut", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infInutEnv
    {
        [XmlAttribute]
        public string Id { get; set; }

        public string tpAmb { get; set; }
        public string xServ { get; set; }
        public string cUF { get; set; }
        public string ano { get; set; }
        public string CNPJ { get; set; }
        public string mod { get; set; }
        public string serie { get; set; }
        public string nNFIni { get; set; }
        public string nNFFin { get; set; }
        public string xJust { get; set; }
    }

    /// <summary>Retorno da inutilização.</summary>
    [XmlRoot("retInutNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retInutNFe
    {
        public retInutNFe()
        {
            infInut = new infInutRet();
        }

        [XmlAttribute]
        public string versao { get; set; }

        public infInutRet infInut { get; set; }

        /// <summary>Pedido assinado que gerou este retorno (não faz parte do leiaute).</summary>
        [XmlIgnore]
        public XmlDocument XmlAssinado { get; set; }

        /// <summary>Monta o procInutNFe: o pedido assinado seguido deste retorno.</summary>
        public string ConstruirXml()
        {
            string pedido = XmlAssinado?.DocumentElement?.OuterXml ?? "";
            string retorno = this.Serializar().DocumentElement.OuterXml;
            return "<procInutNFe versao=\"" + (versao ?? "4.00") + "\" xmlns=\"" + FunctionNFe.NamespaceNFe + "\">" +
                   pedido + retorno + "</procInutNFe>";
        }
    }

    [XmlRoot("infInut", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infInutRet
    {
        [XmlAttribute]
        public string Id { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }
        public string cUF { get; set; }
        public int ano { get; set; }
        public string CNPJ { get; set; }
        public string mod { get; set; }
        public int serie { get; set; }
        public int? nNFIni { get; set; }
        public int? nNFFin { get; set; }
        public string dhRecbto { get; set; }
        public string nProt { get; set; }

        public bool ShouldSerializenNFIni() => nNFIni.HasValue;
        public bool ShouldSerializenNFFin() => nNFFin.HasValue;
    }

    /// <summary>Inutilização processada: pedido e retorno.</summary>
    [XmlRoot("procInutNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class procInutNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        [XmlElement("inutNFe")]
        public InutNFe inutNFe { get; set; }

        public retInutNFe retInutNFe { get; set; }
    }
}
