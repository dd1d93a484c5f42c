/*
 * Defines string-only data contracts for service replies. The outer class holds status flags,
 * times and a version. The nested retWSLinearLog wraps a single log text, and retWsLinear holds a
 * return type, XML return payloads, errors, and a cStat and xMotivo pair.
 */
using System.Runtime.Serialization;

namespace CydeRo.Model
{
    /// <summary>
    /// DataMember without a Name uses the property name as the serialized name, so renaming a
    /// property changes the expected key.
    /// </summary>
    [DataContract]
    public class retWSConsultaStatusOperarcional
    {
        [DataMember]
        public string status { get; set; }

        [DataMember]
        public string internet { get; set; }

        [DataMember]
        public string VersaoVelleTo { get; set; }

        [DataMember]
        public string CONTPEND_EXEC { get; set; }

        [DataMember]
        public string CONTAUTO_HABILITADO { get; set; }

        [DataMember]
        public string CONTAUTO_TIME { get; set; }

        [DataMember]
        public string CONTAUTOPDV_TIME { get; set; }

        [DataMember]
        public string PossuiRestricao { get; set; }


        /// <summary>
        /// Because it is nested, code outside the class refers to it as
        /// retWSConsultaStatusOperarcional.retWSLinearLog.
        /// </summary>
        [DataContract]
        public class retWSLinearLog
        {
            [DataMember]
            public string Log { get; set; }
        }

        public class retWsLinear
        {

            [DataMember]
            public string TipoRetorno { get; set; }


            [DataMember]
            public string RetXML { get; set; }

            [DataMember]
            public string XmlRetorno { get; set; }

            [DataMember]
            public string Erros { get; set; }

            [DataMember]
            public string strXmlRetEv { get; set; }

            [DataMember]
            public string cStat { get; set; }

            [DataMember]
            public string xMotivo { get; set; }
        }
    }
}
