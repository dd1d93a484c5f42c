using System.Linq;
using System.Xml;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using LinearEstruturaXML.NFE.Utils;
using Xunit;

namespace Linear.Tests.LinearEstruturaXML
{
    public class LeiauteNFeTests
    {
        const string Ns = "http://www.portalfiscal.inf.br/nfe";
        const string Chave = "35261212345678000199650010000012341000012345";

        [Fact]
        public void RetornoDaAutorizacao_LeLoteEProtocoloDaNota()
        {
            string xml =
                "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
                "<retEnviNFe versao=\"4.00\" xmlns=\"" + Ns + "\">" +
                "<tpAmb>2</tpAmb><verAplic>SP_NFCE_PL_009_V400</verAplic><cStat>104</cStat>" +
                "<xMotivo>Lote processado</xMotivo><cUF>35</cUF><dhRecbto>2026-12-14T10:15:30-03:00</dhRecbto>" +
                "<protNFe versao=\"4.00\"><infProt Id=\"ID135260000012345\"><tpAmb>2</tpAmb>" +
                "<verAplic>SP_NFCE_PL_009_V400</verAplic><chNFe>" + Chave + "</chNFe>" +
                "<dhRecbto>2026-12-14T10:15:30-03:00</dhRecbto><nProt>135260000012345</nProt>" +
                "<digVal>q1w2e3r4t5y6u7i8o9p0a1s2d3f=</digVal><cStat>100</cStat>" +
                "<xMotivo>Autorizado o uso da NF-e</xMotivo></infProt></protNFe></retEnviNFe>";

            retEnviNFe ret = FunctionNFe.DeserializarNFe<retEnviNFe>(xml);

            Assert.Equal("104", ret.cStat);
            Assert.Equal("4.00", ret.versao);
            Assert.Equal(100, ret.protNFe.infProt.cStat);
            Assert.Equal(Chave, ret.protNFe.infProt.chNFe);
            Assert.Equal("135260000012345", ret.protNFe.infProt.nProt);
            Assert.Equal("ID135260000012345", ret.protNFe.infProt.Id);

            // The program serializes protNFe to put it after the NFe inside nfeProc.
            XmlElement prot = ret.protNFe.Serializar().DocumentElement;
            Assert.Equal("protNFe", prot.LocalName);
            Assert.Equal(Ns, prot.NamespaceURI);
            Assert.Equal("135260000012345", prot["infProt"]["nProt"].InnerText);
        }

        [Fact]
        public void RetornoDaInutilizacao_LeFaixaEMontaProcInutNFe()
        {
            string xml =
                "<retInutNFe versao=\"4.00\" xmlns=\"" + Ns + "\"><infInut Id=\"ID135260000099999\">" +
                "<tpAmb>2</tpAmb><verAplic>SP_NFCE_PL_009_V400</verAplic><cStat>102</cStat>" +
                "<xMotivo>Inutilizacao de numero homologado</xMotivo><cUF>35</cUF><ano>26</ano>" +
                "<CNPJ>12345678000199</CNPJ><mod>65</mod><serie>1</serie><nNFIni>1234</nNFIni><nNFFin>1236</nNFFin>" +
                "<dhRecbto>2026-12-14T11:00:00-03:00</dhRecbto><nProt>135260000099999</nProt></infInut></retInutNFe>";

            retInutNFe ret = FunctionNFe.DeserializarNFe<retInutNFe>(xml);

            Assert.Equal(102, ret.infInut.cStat);
            Assert.Equal(1234, ret.infInut.nNFIni.Value);
            Assert.Equal(1236, ret.infInut.nNFFin.Value);
            Assert.Equal(1, ret.infInut.serie);
            Assert.Equal("135260000099999", ret.infInut.nProt);

            // ConstruirXml puts the signed request and the reply inside procInutNFe, which reads back.
            var pedido = new XmlDocument();
            pedido.LoadXml("<inutNFe versao=\"4.00\" xmlns=\"" + Ns + "\"><infInut Id=\"ID35261234567800019965001000001234000001236\">" +
                           "<tpAmb>2</tpAmb><xServ>INUTILIZAR</xServ><cUF>35</cUF><ano>26</ano></infInut></inutNFe>");
            ret.XmlAssinado = pedido;
            procInutNFe proc = FunctionNFe.DeserializarNFe<procInutNFe>(ret.ConstruirXml());
            Assert.Equal("INUTILIZAR", proc.inutNFe.infInut.xServ);
            Assert.Equal("135260000099999", proc.retInutNFe.infInut.nProt);

            // Files rebuilt by the program wrap the reply in a procInutNFe without namespace.
            procInutNFe semNamespace = FunctionNFe.DeserializarNFe<procInutNFe>("<procInutNFe><InutNFe/>" + xml + "</procInutNFe>");
            Assert.Equal(1236, semNamespace.retInutNFe.infInut.nNFFin);
        }

        [Fact]
        public void EnviNFe_SerializaNoLeiauteDoLote()
        {
            XmlElement raiz = FunctionNFe.Serializar(new enviNFe
            {
                versao = "4.00",
                idLote = 1L.ToString("000000000000000"),
                indSinc = ((int)ProcEnvNFe.Sefaz).ToString()
            }).DocumentElement;

            Assert.Equal("enviNFe", raiz.LocalName);
            Assert.Equal(Ns, raiz.NamespaceURI);
            Assert.Equal("4.00", raiz.GetAttribute("versao"));
            Assert.Equal(new[] { "idLote", "indSinc" }, raiz.ChildNodes.Cast<XmlNode>().Select(n => n.LocalName));
            Assert.Equal("000000000000001", raiz["idLote"].InnerText);
            Assert.Equal("1", raiz["indSinc"].InnerText);
        }

        [Fact]
        public void InutNFe_SerializaNoLeiauteDoPedido()
        {
            XmlElement raiz = FunctionNFe.Serializar(new InutNFe
            {
                versao = "4.00",
                infInut = new infInutEnv
                {
                    Id = "ID35261234567800019965001000001234000001236",
                    tpAmb = "2", xServ = "INUTILIZAR", cUF = "35", ano = "26", CNPJ = "12345678000199",
                    mod = "65", serie = "1", nNFIni = "1234", nNFFin = "1236", xJust = "Falha na sequencia de numeracao"
                }
            }).DocumentElement;

            Assert.Equal("inutNFe", raiz.LocalName);
            Assert.Equal(Ns, raiz.NamespaceURI);
            Assert.Equal("4.00", raiz.GetAttribute("versao"));
            XmlElement inf = raiz["infInut"];
            Assert.Equal("ID35261234567800019965001000001234000001236", inf.GetAttribute("Id"));
            Assert.Equal(new[] { "tpAmb", "xServ", "cUF", "ano", "CNPJ", "mod", "serie", "nNFIni", "nNFFin", "xJust" },
                         inf.ChildNodes.Cast<XmlNode>().Select(n => n.LocalName));
            Assert.Null(raiz["Signature", "http://www.w3.org/2000/09/xmldsig#"]);
        }
    }
}
