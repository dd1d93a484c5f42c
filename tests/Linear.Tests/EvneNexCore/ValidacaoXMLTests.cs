using System.Xml;
using EvneNex.Model;
using EvneNex.Services;
using Xunit;

namespace Linear.Tests.EvneNexCore
{
    public class ValidacaoXMLTests
    {
        private static XmlDocument Cancelamento(string nProt)
        {
            var xml = new XmlDocument();
            xml.LoadXml("<procEventoNFe versao=\"1.00\" xmlns=\"http://www.portalfiscal.inf.br/nfe\">" +
                        "<evento versao=\"1.00\"><infEvento Id=\"ID1101113525071122233300018165001000000050100000123001\"><tpEvento>110111</tpEvento></infEvento></evento>" +
                        "<retEnvEvento versao=\"1.00\"><idLote>1</idLote><cStat>128</cStat><retEvento versao=\"1.00\"><infEvento>" +
                        "<cStat>135</cStat><chNFe>35250711222333000181650010000000501000001230</chNFe><nProt>" + nProt + "</nProt>" +
                        "</infEvento></retEvento></retEnvEvento></procEventoNFe>");
            return xml;
        }

        [Fact]
        public void CancelamentoDoPdv_TemProtocoloSoComONumeroDaSefaz()
        {
            Assert.True(ValidacaoXML.VerificarProtocoloXML(WSStatus.Cancelamento, Cancelamento("135250000012345")));
            Assert.False(ValidacaoXML.VerificarProtocoloXML(WSStatus.Cancelamento, Cancelamento("")));
        }

        [Fact]
        public void Rejeicao878_NotaAssinadaVoltaParaNovaTransmissao()
        {
            const string chave = "35250711222333000181650010000000501000001230";
            var xml = new XmlDocument();
            xml.LoadXml("<NFe xmlns=\"http://www.portalfiscal.inf.br/nfe\"><infNFe Id=\"NFe" + chave + "\"><ide><cDV>0</cDV></ide><emit><CNPJ>11222333000181</CNPJ><xNome>Loja</xNome>" +
                        "<enderEmit><xLgr>Rua</xLgr><nro>1</nro><xBairro>Centro</xBairro><cMun>3550308</cMun><xMun>Sao Paulo</xMun><UF>SP</UF></enderEmit></emit></infNFe>" +
                        "<infNFeSupl><qrCode>q</qrCode><urlChave>u</urlChave></infNFeSupl><Signature/></NFe>");
            int tentativas = 0;
            string chaveNFCe = chave, strXml = xml.InnerXml;
            object retorno = null;
            Assert.Equal(1, new RejeicaoService().ValidaRejeicao(878, ref tentativas, ref chaveNFCe, ref retorno, ref xml, ref strXml));
        }
    }
}
