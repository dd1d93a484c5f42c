using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace LinearEstruturaXML.CFe.Completo
{
    /// <summary>Arquivo XML do CF-e (SAT/MF-e, leiaute 0.07) gravado pelo PDV no livro fiscal (raiz
    /// CFe). O programa só o lê e grava de novo em outro nome, por isso o conteúdo é guardado inteiro.</summary>
    [XmlRoot("CFe")]
    public class XMLCFeMFv007
    {
        [XmlAnyAttribute]
        public XmlAttribute[] Atributos { get; set; }

        [XmlAnyElement]
        public List<XmlElement> Elementos { get; set; }
    }
}
