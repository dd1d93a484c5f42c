/*
 * Request body for the CupomVerde upload. Newtonsoft serializes the properties under their names
 * as spelled, so the list's key is "comprovatesPagamento". The constructor starts the list empty
 * so callers can Add at once.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;

namespace DorveTo.Model.CupomVerde
{
   public class EnvioXML
    {
        public EnvioXML()
        {
            var comprovantesPgto = new List<comprovantesPagamento>();
            comprovatesPagamento = comprovantesPgto;
            
        }
        
        public string xml { get; set; }
        public string cpf { get; set; }
        public List<comprovantesPagamento> comprovatesPagamento { get; set; }


    }
}
