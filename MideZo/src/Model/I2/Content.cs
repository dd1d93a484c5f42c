/*
 * Data contracts for the JSON body that Request.EnviarArquivo posts. An outer object has a single
 * "content" member, which carries the content type, the file name and the file text as payload.
 */
using System;
using System.Runtime.Serialization;

namespace MideZo.Model.I2
{
    [DataContract]
    public class content
    {

        [DataMember(Name = "content")]
        public Content Content { get; set; }

    }

    [DataContract]
    public class Content
    {
        [DataMember(Name = "Content-Type")]
        public string ContentType { get; set; }


        [DataMember(Name = "file_name")]
        public string FileName { get; set; }


        [DataMember(Name = "payload")]
        public string Payload { get; set; }
    }
}
