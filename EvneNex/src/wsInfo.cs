/*
 * Data-transfer shapes for web service replies: an operational status check, a log text, and a
 * general result. The general result holds a return type, XML payloads, errors, a status code with
 * its reason, and an untyped return value. The DataMember attribute marks which members the data
 * contract serializer reads and writes.
 */
using System;
using System.Runtime.Serialization;

namespace EvneNex
{
    [DataContract]
    public class retWSConsultaStatusOperarcional
    {
        // Gets or sets the status
        [DataMember]
        public String status { get; set; }
        [DataMember]
        public String internet { get; set; }
        [DataMember]
        public String VersaoVelleTo { get; set; }
    }


    [DataContract]
    public class retWSLinearLog
    {
        [DataMember]
        public String Log { get; set; }
    }

    public class retWsLinear
    {        
        [DataMember]
        public String TipoRetorno { get; set; }
        [DataMember]
        public String RetXML { get; set; }
        [DataMember]
        public String XmlRetorno { get; set; }
        [DataMember]
        public String Erros { get; set; }
        [DataMember]
        public String strXmlRetEv { get; set; }
        [DataMember]
        public String cStat { get; set; }
        [DataMember]
        public String xMotivo { get; set; }
        /// <summary>
        /// Typed as object, so any value may be returned and callers must cast it.
        /// </summary>
        [DataMember]
        public object strRetorno { get; set; }
    }
}
