using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento
{
    /// <summary>Tipos de evento da NF-e (o valor é o tpEvento do leiaute).</summary>
    public enum TipoEvento
    {
        CartaCorrecao = 110110,
        CancelamentoNFe = 110111,
        CancelamentoSubst = 110112,
        ConfirmacaoOperacao = 210200,
        CienciaOperacao = 210210,
        DesconhecimentoOperacao = 210220,
        OperacaoNaoRealizada = 210240
    }

    /// <summary>Evento da NF-e (cancelamento, carta de correção, manifestação).</summary>
    [XmlRoot("evento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class evento
    {
        [XmlAttribute]
        public string versao { get; set; }

        public infEventoEnv infEvento { get; set; }

        [XmlAnyElement("Signature", Namespace = "http://www.w3.org/2000/09/xmldsig#")]
        public XmlElement Signature { get; set; }
    }

    [XmlRoot("infEvento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infEventoEnv
    {
        public infEventoEnv()
        {
            detEvento = new detEvento();
        }

        [XmlAttribute]
        public string Id { get; set; }

        public string cOrgao { get; set; }
        public string tpAmb { get; set; }
        public string CNPJ { get; set; }
        public string CPF { get; set; }
        public string chNFe { get; set; }
        public string dhEvento { get; set; }
        public string tpEvento { get; set; }
        public string nSeqEvento { get; set; }
        public string verEvento { get; set; }
        public detEvento detEvento { get; set; }
    }

    /// <summary>Detalhe do evento; só os campos do tipo de evento vêm preenchidos.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class detEvento
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string descEvento { get; set; }
        public string cOrgaoAutor { get; set; }
        public string tpAutor { get; set; }
        public string verAplic { get; set; }
        public string nProt { get; set; }
        public string xJust { get; set; }
        public string chNFeRef { get; set; }
        public string xCorrecao { get; set; }
        public string xCondUso { get; set; }
    }

    /// <summary>Lote de eventos (NFeRecepcaoEvento4).</summary>
    [XmlRoot("envEvento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class envEvento
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string idLote { get; set; }
        public evento evento { get; set; }
    }

    [XmlRoot("retEnvEvento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retEnvEvento
    {
        [XmlAttribute]
        public string versao { get; set; }

        public long idLote { get; set; }
        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string cOrgao { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }

        [XmlElement("retEvento")]
        public List<retEvento> retEvento { get; set; }
    }

    [XmlRoot("retEvento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retEvento
    {
        [XmlAttribute]
        public string versao { get; set; }

        public infEventoRet infEvento { get; set; }
    }

    [XmlRoot("infEvento", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infEventoRet
    {
        [XmlAttribute]
        public string Id { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string cOrgao { get; set; }
        public int cStat { get; set; }
        public string xMotivo { get; set; }
        public string chNFe { get; set; }
        public string tpEvento { get; set; }
        public string xEvento { get; set; }
        public string nSeqEvento { get; set; }
        public string CNPJDest { get; set; }
        public string CPFDest { get; set; }
        public string emailDest { get; set; }
        public string dhRegEvento { get; set; }
        public string nProt { get; set; }
    }

    /// <summary>Evento processado. O programa grava o evento com o retEnvEvento do lote; o
    /// leiaute da SEFAZ (retConsSitNFe) traz o retEvento.</summary>
    [XmlRoot("procEventoNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class procEventoNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public evento evento { get; set; }
        public retEnvEvento retEnvEvento { get; set; }
        public retEvento retEvento { get; set; }
    }
}
