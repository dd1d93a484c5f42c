using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.NFCe
{
    /// <summary>Arquivo XML da NFC-e gravado pelo PDV no livro fiscal (raiz NFe). O programa só o
    /// lê e grava de novo em outro nome, por isso o conteúdo é guardado inteiro.</summary>
    [XmlRoot("NFe", Namespace = "http://www.portalfiscal.inf.br/nfe")]
    public class XMLNFCe
    {
        [XmlAnyAttribute]
        public XmlAttribute[] Atributos { get; set; }

        [XmlAnyElement]
        public List<XmlElement> Elementos { get; set; }
    }
}
