/*
 * JSON reply from the authentication endpoint: the key value and its lifetime in seconds, which
 * Token adds to the current time.
 */
using System.Runtime.Serialization;

namespace MideZo.Core.Model.WSLinear.Autenticacao
{
  [DataContract]
  public class TokenResponse
  {
    [DataMember(Name = "valor")]
    public string Valor { get; set; }

    [DataMember(Name = "expiraEm")]
    public int ExpiraEm { get; set; }
  }
}
