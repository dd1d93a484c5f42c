using System.Xml.Serialization;
using LinearEstruturaXML.NFE.BaseNF.Protocolo;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao
{
    /// <summary>Forma de processamento do lote (indSinc do enviNFe).</summary>
    public enum ProcEnvNFe
    {
        Assincrono = 0,
        Sincrono = 1,
        /// <summary>Processamento síncrono, o único que as SEFAZ aceitam para a NFC-e.</summary>
        Sefaz = 1
    }

    /// <summary>Lote de envio para a autorização (NFeAutorizacao4). As NF-e assinadas são
    /// acrescentadas ao elemento raiz depois de serializado.</summary>
    [XmlRoot("enviNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class enviNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string idLote { get; set; }
        public string indSinc { get; set; }
    }

    /// <summary>Retorno da autorização.</summary>
    [XmlRoot("retEnviNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retEnviNFe
    {
        public retEnviNFe()
        {
            protNFe = new protNFe();
        }

        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string cUF { get; set; }
        public string dhRecbto { get; set; }
        public infRec infRec { get; set; }
        public protNFe protNFe { get; set; }
    }

    /// <summary>Recibo do lote (processamento assíncrono).</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infRec
    {
        public string nRec { get; set; }
        public string tMed { get; set; }
    }

    /// <summary>Consulta do recibo do lote (NFeRetAutorizacao4).</summary>
    [XmlRoot("consReciNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class consReciNFe
    {
        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string nRec { get; set; }
    }

    [XmlRoot("retConsReciNFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retConsReciNFe
    {
        public retConsReciNFe()
        {
            protNFe = new protNFe();
        }

        [XmlAttribute]
        public string versao { get; set; }

        public string tpAmb { get; set; }
        public string verAplic { get; set; }
        public string nRec { get; set; }
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string cUF { get; set; }
        public string dhRecbto { get; set; }
        public string cMsg { get; set; }
        public string xMsg { get; set; }
        public protNFe protNFe { get; set; }
    }
}
