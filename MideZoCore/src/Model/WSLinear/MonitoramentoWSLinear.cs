/*
 * Reads a status snapshot from a web service's api/ping endpoint and deserializes it into the app
 * version, the time of the last processed Nfce, the hours it has been running, the database name
 * and the provider. The parameterless overload takes the base address from ConfiguracaoWSLinear
 * and delegates to the other one. Both overloads return null instead of throwing.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System.Runtime.Serialization;
using EvneNex.Model;

namespace MideZo.Core.Model.WSLinear
{
    [DataContract]
    public class MonitoramentoWSLinear
    {
        [DataMember(Name = "versaoApp")]
        public string VersaoApp { get; set; }

        [DataMember(Name = "dataHoraUltimaNfceProcessada")]
        public object DataHoraUltimaNfceProcessada { get; set; }

        [DataMember(Name = "horasEmExecucao")]
        public double HorasEmExecucao { get; set; }

        [DataMember(Name = "nomeBanco")]
        public string NomeBanco { get; set; }

        [DataMember(Name = "provider")]
        public string Provider { get; set; }

        public static MonitoramentoWSLinear RecuperaDados(string baseUrl)
        {
            try
            {
                // The base is joined to the path as given, so it must end with a slash for
                // api/ping to become a new path segment.
                string url = $"{baseUrl}api/ping";

                string json = Http.Get(url, new System.Collections.Generic.Dictionary<string, object>() { }, false);

                return LinearMonitorCommons.Model.BaseModel.DeserializeJSon<MonitoramentoWSLinear>(json);
            }
            catch (System.Exception e)
            {
                // The failure is reported through TrataErro before the null is returned.
                TrataErro.Excecao(e);
                return null;
            }
        }

        public static MonitoramentoWSLinear RecuperaDados()
        {
            try
            {
                ConfiguracaoWSLinear configuracao = new ConfiguracaoWSLinear();

                return MonitoramentoWSLinear.RecuperaDados(configuracao.BaseUrl);
            }
            catch (System.Exception)
            {

                // Failures from the inner call are already reported there; here, only a failure
                // while reading the configuration ends in a null without a report.
                return null;
            }
        }
    }
}
