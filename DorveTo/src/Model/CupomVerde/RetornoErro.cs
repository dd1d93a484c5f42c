/*
 * Shape of a CupomVerde error response, read from JSON as code and message.
 */
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace DorveTo.Model.CupomVerde
{
    public class RetornoErro
    {
        public string code { get; set; }
        public string message { get; set; }
    }
}
