/*
 * Data-contract classes for deserializing a response whose "response" list holds entries with a
 * "key" and a "detail" object. That object's "detail" text lands in mensagem and its "code" in
 * Code.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Model
{
    [DataContract]
    public class ResponseArmazenagemXML
    {
        [DataMember(Name = "response")]
        public List<Response> Response { get; set; }
    }

    [DataContract]
    public class Response
    {
        [DataMember(Name = "detail")]
        public Detail Detail { get; set; }

        [DataMember(Name = "key")]
        public string Key { get; set; }
    }

    [DataContract]
    public class Detail
    {
        [DataMember(Name = "detail")]
        public string mensagem { get; set; }

        [DataMember(Name = "code")]
        public string Code { get; set; }
    }
}
