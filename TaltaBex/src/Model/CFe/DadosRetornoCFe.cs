/*
 * Parses a sale's stored XML into an XmlDocument and maps it onto an authorization (CFeProc) or
 * cancellation (CFeCanc) object; it also supplies a temporary table name. The XmlDocument from
 * RetornarXMLDocument feeds either deserialize method, and those turn failures into a return value
 * instead of throwing.
 */
namespace TaltaBex.Model.CFe {


    public class DadosRetornoCFe {
        public System.Xml.XmlDocument RetornarXMLDocument(DadosVenda _dados) {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();

            // The stripped text is written back to _dados, changing the caller's object.
            _dados.Xml = EvneNex.Util.RemoveXMLDeclaration(_dados.Xml);

            doc.LoadXml(_dados.Xml);
            return doc;
        }

        public LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeProc RetornarXMLDeserializado_Autorizacao(System.Xml.XmlDocument _xmlDoc) {
            try {
                LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeProc ret;

                try {
                    ret = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeProc>(_xmlDoc.InnerXml);
                }
                catch {
                    System.Xml.XmlDocument _doc = new System.Xml.XmlDocument();
                    // On failure the content is wrapped in a CFeProc root and retried; a second
                    // failure returns null via the outer catch.
                    _doc.LoadXml("<CFeProc>" + _xmlDoc.InnerXml + "</CFeProc>");
                    ret = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeProc>(_doc.InnerXml);
                }
                return ret;
            }
            catch (System.Exception) {
                return null;
            }
        }

        public LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeCanc RetornarXMLDeserializado_Cancelamento(System.Xml.XmlDocument _xmlDoc) {
            try {
                // Because the inner catch swallows errors, a failed deserialization returns this
                // empty instance rather than null.
                LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeCanc ret = new LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeCanc();

                try {
                    ret = LinearEstruturaXML.NFE.Utils.FunctionNFe.DeserializarNFe<LinearEstruturaXML.Model.SatFiscal.BaseCFe.CFeCanc>(_xmlDoc.InnerXml);
                }
                catch {
                }
                return ret;
            }
            catch (System.Exception) {
                return null;
            }
        }

        public string RetornarTabelaTemporaria() {
            string Tabelatemp = EvneNex.Util.TabelaTemporaria("cfetemp");
            // Drops any leftover table of that name; the table itself isn't created here.
            EvneNex.Model.BaseModel.ExecutaQuery("drop table if exists " + Tabelatemp);
            return Tabelatemp;
        }
    }
}
