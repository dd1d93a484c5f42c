/*
 * A health check entry serialized through a data contract with snake_case member names. The
 * nullable start, finish and success members are left out of the output while null, so only
 * description is always written.
 */
using System;
using System.Runtime.Serialization;

namespace MideZo.Core.Model.Health
{
  [DataContract]
  class HealthCheckInfo
  {
    [DataMember(Name = "description")]
    public string Description { get; set; }

    [DataMember(Name = "started_at", EmitDefaultValue = false)]
    public DateTime? StartedAt { get; set; }

    [DataMember(Name = "finished_at", EmitDefaultValue = false)]
    public DateTime? FinishedAt { get; set; }

    [DataMember(Name = "success", EmitDefaultValue = false)]
    public bool? Success { get; set; }
  }
}
