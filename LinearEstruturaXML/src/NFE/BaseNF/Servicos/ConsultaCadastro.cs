using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Servicos.ConsultaCadastro
{
    /// <summary>Consulta cadastro de contribuinte (CadConsultaCadastro4).</summary>
    [XmlRoot("ConsCad", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ConsCad
    {
        [XmlAttribute]
        public string versao { get; set; }

        public infConsEnv infCons { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infConsEnv
    {
        public string xServ { get; set; }
        public string UF { get; set; }
        public string IE { get; set; }
        public string CNPJ { get; set; }
        public string CPF { get; set; }
    }

    [XmlRoot("retConsCad", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class retConsCad
    {
        [XmlAttribute]
        public string versao { get; set; }

        public infConsRet infCons { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class infConsRet
    {
        public string verAplic { get; set; }
        public string cStat { get; set; }
        public string xMotivo { get; set; }
        public string UF { get; set; }
        public string IE { get; set; }
        public string CNPJ { get; set; }
        public string CPF { get; set; }
        public string dhCons { get; set; }
        public string cUF { get; set; }
    }
}
