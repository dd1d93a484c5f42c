/*
 * CresceVendas response whose payload is a single user.
 */
using System.Runtime.Serialization;

namespace ZenriVan.Models.CresceVendas.V2
{
    [DataContract]
    public class UsuarioResponse : BaseResponse
    {
        [DataMember(Name = "user")] public Usuario Usuario { get; set; }
    }
}
