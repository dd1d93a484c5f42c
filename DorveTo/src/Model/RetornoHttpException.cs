/*
 * Exception that carries a message string and can turn itself into a JSON HTTP body.
 */
using System;
using System.Net.Http;
using System.Runtime.Serialization;


namespace DorveTo.Model
{
    [DataContract]
    public class RetornoHttpException : Exception
    {
        [DataMember(Name = "mensagem")]
        public string Mensagem { get; set; }

        public RetornoHttpException(string mensagem)
        {
            // Only Mensagem is set; the base Exception message stays at its default.
            this.Mensagem = mensagem;
        }

        public HttpContent TrataErro()
        {
            try
            {
                // Serializes this whole object with Json.NET into UTF-8 text typed as
                // application/json.
                return new System.Net.Http.StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(this), System.Text.Encoding.UTF8, "application/json");
            }
            catch
            {
                throw;
            }
        }
    }
}
