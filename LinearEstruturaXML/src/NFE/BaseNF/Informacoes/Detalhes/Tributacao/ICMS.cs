using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.Tributacao
{
    /// <summary>Grupo ICMS do item: só um dos grupos vem preenchido. ICMS41 e ICMS50 não são elementos do
    /// leiaute (os CST 41 e 50 vêm no grupo ICMS40) e ficam nulos.</summary>
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS
    {
        public ICMS00 ICMS00 { get; set; }
        public ICMS10 ICMS10 { get; set; }
        public ICMS20 ICMS20 { get; set; }
        public ICMS30 ICMS30 { get; set; }
        public ICMS40 ICMS40 { get; set; }
        public ICMS40 ICMS41 { get; set; }
        public ICMS40 ICMS50 { get; set; }
        public ICMS51 ICMS51 { get; set; }
        public ICMS60 ICMS60 { get; set; }
        public ICMS61 ICMS61 { get; set; }
        public ICMS70 ICMS70 { get; set; }
        public ICMS90 ICMS90 { get; set; }
        public ICMSSN101 ICMSSN101 { get; set; }
        public ICMSSN102 ICMSSN102 { get; set; }
        public ICMSSN201 ICMSSN201 { get; set; }
        public ICMSSN202 ICMSSN202 { get; set; }
        public ICMSSN500 ICMSSN500 { get; set; }
        public ICMSSN900 ICMSSN900 { get; set; }
    }

    // Grupos de ICMS, campos na ordem do leiaute; os opcionais do leiaute são anuláveis.
    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS00
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal? pFCP { get; set; }
        public decimal? vFCP { get; set; }

        public bool ShouldSerializepFCP() => pFCP.HasValue;
        public bool ShouldSerializevFCP() => vFCP.HasValue;
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS10
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal vBCST { get; set; }
        public decimal vICMSST { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS20
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal? pFCP { get; set; }
        public decimal? vFCP { get; set; }

        public bool ShouldSerializepFCP() => pFCP.HasValue;
        public bool ShouldSerializevFCP() => vFCP.HasValue;
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS30
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal vBCST { get; set; }
        public decimal vICMSST { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS40
    {
        public string orig { get; set; }
        public string CST { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS51
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal? vBC { get; set; }
        public decimal? pICMS { get; set; }
        public decimal? vICMS { get; set; }

        public bool ShouldSerializevBC() => vBC.HasValue;
        public bool ShouldSerializepICMS() => pICMS.HasValue;
        public bool ShouldSerializevICMS() => vICMS.HasValue;
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS60
    {
        public string orig { get; set; }
        public string CST { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS61
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal adRemICMSRet { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS70
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal vBC { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
        public decimal vBCST { get; set; }
        public decimal vICMSST { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMS90
    {
        public string orig { get; set; }
        public string CST { get; set; }
        public decimal? vBC { get; set; }
        public decimal? pICMS { get; set; }
        public decimal? vICMS { get; set; }
        public decimal? vBCST { get; set; }
        public decimal? vICMSST { get; set; }

        public bool ShouldSerializevBC() => vBC.HasValue;
        public bool ShouldSerializepICMS() => pICMS.HasValue;
        public bool ShouldSerializevICMS() => vICMS.HasValue;
        public bool ShouldSerializevBCST() => vBCST.HasValue;
        public bool ShouldSerializevICMSST() => vICMSST.HasValue;
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN101
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN102
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN201
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN202
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN500
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
    }

    [XmlType(Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class ICMSSN900
    {
        public string orig { get; set; }
        public string CSOSN { get; set; }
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
