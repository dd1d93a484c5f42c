using System.Xml;
using EvneNex.Model;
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
    }
}
