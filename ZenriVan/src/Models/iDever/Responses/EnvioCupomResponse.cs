/*
 * Receipt submission reply: a status code, message and description, plus a Data body. The sibling
 * contracts build that body.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ZenriVan.Models.iDever.Responses
{
    public class EnvioCupomResponse : GenericResponse
    {
        [DataMember(Name = "statusCode")]
        public int StatusCode { get; set; }
        
        [DataMember(Name = "message")]
        public string Message { get; set; }
        
        [DataMember(Name = "description")]
        public string Description { get; set; }
        
        /// <summary>
        /// This Data is the class defined further down in this same namespace, not a framework
        /// type.
        /// </summary>
        [DataMember(Name = "data")]
        public Data Data { get; set; }
    }

    /// <summary>
    /// Links a protocol string, bound to the key "protocolo", to the receipt's IdentCupom.
    /// </summary>
    [DataContract]
    public class Protocolo
    {
        [DataMember(Name = "protocolo")]
        public string ProtocoloId { get; set; }
        
        [DataMember(Name = "identCupom")]
        public string IdentCupom { get; set; }
    }

    /// <summary>
    /// Valor is a bool here, unlike PreferenciaResponse, where the same key holds an object.
    /// </summary>
    [DataContract]
    public class Preferencia
    {
        [DataMember(Name = "chave")]
        public string Chave { get; set; }
        
        [DataMember(Name = "valor")]
        public bool Valor { get; set; }
    }

    /// <summary>
    /// Nests one Protocolo, a list of Preferencia and a list of CupomSorteio under the customer
    /// message and the observation.
    /// </summary>
    [DataContract]
    public class Data
    {
        [DataMember(Name = "mensagemCliente")]
        public string MensagemCliente { get; set; }

        [DataMember(Name = "observacao")]
        public string Observacao { get; set; }

        [DataMember(Name = "protocolo")]
        public Protocolo Protocolo { get; set; }

        [DataMember(Name = "preferencias")]
        public List<Preferencia> Preferencias { get; set; }

        [DataMember(Name = "cuponsSorteio")]
        public List<CupomSorteio> CuponsSorteio { get; set; }
    }

    /// <summary>
    /// A campaign name paired with a template string.
    /// </summary>
    [DataContract]
    public class CupomSorteio
    {
        [DataMember(Name = "campanha")]
        public string Campanha { get; set; }

        [DataMember(Name = "template")]
        public string Template { get; set; }
    }
}
