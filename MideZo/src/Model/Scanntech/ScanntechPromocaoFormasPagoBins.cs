/*
 * Data contract carrying one string, serialized under the JSON key "bin".
 */
using System.Runtime.Serialization;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechPromocaoFormasPagoBins
    {
        [DataMember(Name = "bin")]
        public string? Bin { get; set; }
    }
}
