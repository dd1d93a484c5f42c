/*
 * Holds one result row as a list of Campo values, serialized to JSON under the key "fields".
 */
using LinearMonitorCommons.Model;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace MideZo.Core.Model
{
    [DataContract()]
    public class Registro
    {
        [DataMember(Name = "fields")]
        public List<Campo> Campos { get; set; }

        public Registro(List<Campo> campos)
        {
            Campos = campos;
        }
    }
}
