using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.Tributacao
{
    /// <summary>Grupo ICMS do item: só um dos grupos (ICMS00 ... ICMSSN900) vem preenchido.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS
    {
        public ICMSGrupo ICMS00 { get; set; }
        public ICMSGrupo ICMS10 { get; set; }
        public ICMSGrupo ICMS20 { get; set; }
        public ICMSGrupo ICMS30 { get; set; }
        public ICMSGrupo ICMS40 { get; set; }
        public ICMSGrupo ICMS41 { get; set; }
        public ICMSGrupo ICMS50 { get; set; }
        public ICMSGrupo ICMS51 { get; set; }
        public ICMSGrupo ICMS60 { get; set; }
        public ICMSGrupo ICMS61 { get; set; }
        public ICMSGrupo ICMS70 { get; set; }
        public ICMSGrupo ICMS90 { get; set; }
        public ICMSGrupo ICMSSN101 { get; set; }
        public ICMSGrupo ICMSSN102 { get; set; }
        public ICMSGrupo ICMSSN201 { get; set; }
        public ICMSGrupo ICMSSN202 { get; set; }
        public ICMSGrupo ICMSSN500 { get; set; }
        public ICMSGrupo ICMSSN900 { get; set; }
    }

    /// <summary>Campos de um grupo de ICMS, na ordem do leiaute.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSGrupo
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public string CSOSN { get; set; }
        public string modBC { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal pFCP { get; set; }
        public decimal vFCP { get; set; }
        public decimal vBCST { get; set; }
        public decimal vICMSST { get; set; }
        public decimal adRemICMSRet { get; set; }
    }

    /// <summary>Grupo do IBS e da CBS do item (reforma tributária).</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class IBSCBS
    {
        public string CST { get; set; }
        public string cClassTrib { get; set; }
        public gIBSCBS gIBSCBS { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSCBS
    {
        public decimal vBC { get; set; }
        public gIBSUF gIBSUF { get; set; }
        public gIBSMun gIBSMun { get; set; }
        public decimal vIBS { get; set; }
        public gCBS gCBS { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gRed
    {
        public decimal pRedAliq { get; set; }
        public decimal pAliqEfet { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSUF
    {
        public decimal pIBSUF { get; set; }
        public gRed gRed { get; set; }
        public decimal vIBSUF { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gIBSMun
    {
        public decimal pIBSMun { get; set; }
        public gRed gRed { get; set; }
        public decimal vIBSMun { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class gCBS
    {
        public decimal pCBS { get; set; }
        public gRed gRed { get; set; }
        public decimal vCBS { get; set; }
    }
}
