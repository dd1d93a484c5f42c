/*
 * Shape of a successful CupomVerde upload response, with impressao and mensagem fields.
 */
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace DorveTo.Model.CupomVerde
{
    public class RetornoOk
    {
        public string impressao { get; set; }
        public string mensagem { get; set; }
    }
}
