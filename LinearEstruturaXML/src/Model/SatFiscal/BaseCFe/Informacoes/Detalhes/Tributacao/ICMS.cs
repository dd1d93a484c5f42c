using System.Xml.Serialization;

namespace LinearEstruturaXML.Model.SatFiscal.BaseCFe.Informacoes.Detalhes.Tributacao
{
    /// <summary>ICMS do item do CF-e SAT: só um dos grupos vem preenchido.</summary>
    public class ICMS
    {
        public ICMSGrupo ICMS00 { get; set; }
        public ICMSGrupo ICMS40 { get; set; }
        public ICMSGrupo ICMSSN102 { get; set; }
        public ICMSGrupo ICMSSN900 { get; set; }
    }

    public class ICMSGrupo
    {
        public string Orig { get; set; }
        public string CST { get; set; }
        public string CSOSN { get; set; }
        public decimal pICMS { get; set; }
        public decimal vICMS { get; set; }
    }

    /// <summary>Grupo do IBS e da CBS do item (reforma tributária).</summary>
    public class IBSCBS
    {
        public string CST { get; set; }
        public string cClassTrib { get; set; }
        public gIBSCBS gIBSCBS { get; set; }
    }

    public class gIBSCBS
    {
        public decimal vBC { get; set; }
        public gIBSUF gIBSUF { get; set; }
        public gIBSMun gIBSMun { get; set; }
        public decimal vIBS { get; set; }
        public gCBS gCBS { get; set; }
    }

    public class gRed
    {
        public decimal pRedAliq { get; set; }
        public decimal pAliqEfet { get; set; }
    }

    public class gIBSUF
    {
        public decimal pIBSUF { get; set; }
        public gRed gRed { get; set; }
        public decimal vIBSUF { get; set; }
    }

    public class gIBSMun
    {
        public decimal pIBSMun { get; set; }
        public gRed gRed { get; set; }
        public decimal vIBSMun { get; set; }
    }

    public class gCBS
    {
        public decimal pCBS { get; set; }
        public gRed gRed { get; set; }
        public decimal vCBS { get; set; }
    }
}
