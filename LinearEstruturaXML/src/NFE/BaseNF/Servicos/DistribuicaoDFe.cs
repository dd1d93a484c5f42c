using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe
{
    /// <summary>Pedido de distribuição de DF-e de interesse (NFeDistribuicaoDFe).</summary>
    [XmlRoot("distDFeInt", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class distDFeInt
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string cUFAutor { get; set; }
        public string CNPJ { get; set; }
        public string CPF { get; set; }
        public distNSU distNSU { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class distNSU
    {
        public string ultNSU { get; set; }
    }

    [XmlRoot("retDistDFeInt", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retDistDFeInt
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string dhResp { get; set; }
        public string ultNSU { get; set; }
        public string maxNSU { get; set; }
        public loteDistDFeInt loteDistDFeInt { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class loteDistDFeInt
    {
        [XmlElement("docZip")]
        public List<docZip> docZip { get; set; }
    }

    /// <summary>Documento compactado (GZip em base64) do lote.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class docZip
    {
        [XmlAttribute]
        public string NSU { get; set; }

        [XmlAttribute]
        public string schema { get; set; }

        [XmlText]
        public string Value { get; set; }
    }

    /// <summary>Resumo de uma NF-e destinada, como o programa o lista.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class resConsDest
    {
        [XmlAttribute]
        public string NSU { get; set; }

        public string chNFe { get; set; }
        public string CNPJ { get; set; }
        public string CPF { get; set; }
        public string xNome { get; set; }
        public string IE { get; set; }
        public string dEmi { get; set; }
        public string tpNF { get; set; }
        public decimal vNF { get; set; }
        public string digVal { get; set; }
        public DateTime dhRecbto { get; set; }
        public string cSitNFe { get; set; }
        public string cSitConf { get; set; }
    }

    /// <summary>Resumo da NF-e (schema resNFe) entregue pela distribuição.</summary>
    [XmlRoot("resNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class resNFe : resConsDest
    {
    }
}
