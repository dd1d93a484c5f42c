/*
 * Data contract for the fields returned by the ListarWebService command: authorizer, version,
 * model, environment, service and URL, plus the last change time. The JSON key servico_id is read
 * straight into the Servicos type, and data_alteracao into a DateTime.
 */
using System;
using System.Runtime.Serialization;

namespace DorveTo.Model.NFCe
{
    [DataContract]
    public class WebService
    {
        #region campos referentes a retorno do comando [ListarWebService]
        [DataMember(Name = "autorizador")]
        public string Autorizador { get; set; }

        [DataMember(Name = "versao")]
        public double Versao { get; set; }

        [DataMember(Name = "modelo")]
        public int Modelo { get; set; }

        [DataMember(Name = "ambiente")]
        public int Ambiente { get; set; }
        
        [DataMember(Name = "servico_id")]
        public Servicos Servico { get; set; }

        [DataMember(Name = "url")]
        public string Url { get; set; }

        [DataMember(Name = "data_alteracao")]
        public DateTime DataAlteracao { get; set; }

        #endregion
    }
}
