/*
 * Pairs one application with its installed version for JSON posting, using the DataMember names
 * "solution_id" and "version". Each factory method reads the version through a Helper call for one
 * application.
 */
using System.Runtime.Serialization;
using LinearMonitorCommons;

namespace MideZo.Core.Model
{
    [DataContract]
    public class AplicativoVersao
    {
        [DataMember(Name = "solution_id")]
        public Aplicativos Aplicativo { get; set; }
        [DataMember(Name = "version")]
        public string Versao { get; set; }

        public static AplicativoVersao RecuperaMySql()
        {
            return new AplicativoVersao { Aplicativo = Aplicativos.MySql, Versao = Helper.RecuperaVersaoMySQL() };
        }

        public static AplicativoVersao RecuperaWSLinear()
        {
            // The WSLinear version comes back as a non-string value and is turned into text with
            // ToString, while the other three are already strings.
            return new AplicativoVersao { Aplicativo = Aplicativos.WSLinear, Versao = Helper.RecuperaVersaoWSLinear().ToString() };
        }

        public static AplicativoVersao RecuperaDorvaTro()
        {
            return new AplicativoVersao { Aplicativo = Aplicativos.DorvaTro, Versao = Helper.RecuperaVersaoDorvaTro() };
        }

        public static AplicativoVersao RecuperaLinearMonitor()
        {
            return new AplicativoVersao { Aplicativo = Aplicativos.LinearMonitor, Versao = Helper.RecuperaVersaoLinearMonitor() };
        }
    }
}
