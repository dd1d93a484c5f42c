using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace LinearEstruturaXML.NFE.Utils
{
    /// <summary>
    /// Serializa e deserializa as classes do leiaute da NF-e/NFC-e (e do CF-e SAT).
    /// </summary>
    public static class FunctionNFe
    {
        public const string NamespaceNFe = "http://www.portalfiscal.inf.br/nfe";

        /// <summary>
        /// Deserializa o XML na classe T. Elementos sem namespace (XML montado pelo próprio
        /// programa, ex.: "&lt;procInutNFe&gt;&lt;InutNFe/&gt;...") são lidos no namespace da raiz de T.
        /// </summary>
        public static T DeserializarNFe<T>(string xml) where T : class, new()
        {
            XmlSerializer xmlSerialize = new XmlSerializer(typeof(T));
            XDocument doc = XDocument.Parse(xml);
            XNamespace ns = NamespaceRaiz(typeof(T));

            if (ns != XNamespace.None)
            {
                foreach (XElement el in doc.Root.DescendantsAndSelf())
                {
                    if (el.Name.Namespace == XNamespace.None)
                        el.Name = ns + el.Name.LocalName;
                    el.Attributes().Where(a => a.IsNamespaceDeclaration && a.Name.LocalName == "xmlns").Remove();
                }
            }

            using (XmlReader reader = doc.CreateReader())
            {
                return (T)xmlSerialize.Deserialize(reader);
            }
        }

        /// <summary>
        /// Serializa um objeto em um documento XML, no namespace da NF-e quando strUrl não é informado.
        /// </summary>
        public static XmlDocument Serializar(this object objectToSerialize, string strUrl = null)
        {
            XmlSerializerNamespaces xmlnsSerialize = new XmlSerializerNamespaces();
            xmlnsSerialize.Add("", strUrl ?? NamespaceRaiz(objectToSerialize.GetType()).NamespaceName);

            XmlDocument docPrinc = new XmlDocument();
            using (MemoryStream streamPrinc = new MemoryStream())
            {
                using (XmlWriter xmlTextWriter = XmlWriter.Create(streamPrinc))
                {
                    new XmlSerializer(objectToSerialize.GetType()).Serialize(xmlTextWriter, objectToSerialize, xmlnsSerialize);
                }
                streamPrinc.Position = 0;
                docPrinc.Load(streamPrinc);
            }
            return docPrinc;
        }

        private static XNamespace NamespaceRaiz(Type tipo)
        {
            XmlRootAttribute raiz = tipo.GetCustomAttribute<XmlRootAttribute>();
            if (raiz != null && raiz.Namespace != null)
                return XNamespace.Get(raiz.Namespace);
            XmlTypeAttribute tipoXml = tipo.GetCustomAttribute<XmlTypeAttribute>();
            if (tipoXml != null && tipoXml.Namespace != null)
                return XNamespace.Get(tipoXml.Namespace);
            return XNamespace.None;
        }
    }
}
