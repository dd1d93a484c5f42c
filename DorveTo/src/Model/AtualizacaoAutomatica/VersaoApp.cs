/*
 * Represents a four-part application version that serializes under lowercase data contract names.
 * It can be built from a System.Version, from a dotted string, or from the version of an already
 * loaded assembly found by name. Criar(string) falls back to RecuperaVersaoCorrente when the text
 * is empty or has too few parts, and ToString writes the same dotted form that Criar(string)
 * reads.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;

namespace DorveTo.Model.AtualizacaoAutomatica
{
    [DataContract]
    public class VersaoApp : IEquatable<VersaoApp>
    {
        [DataMember(Name = "major")]
        public int Major { get; set; }

        [DataMember(Name = "minor")]
        public int Minor { get; set; }

        [DataMember(Name = "build_number")]
        public int BuildNumber { get; set; }

        [DataMember(Name = "revision")]
        public int Revision { get; set; }

        public static VersaoApp Criar(Version versionInfo)
        {
            // Build and Revision are copied as they are, so a Version created with only two or
            // three components gives -1 for the missing ones.
            return new VersaoApp() { BuildNumber = versionInfo.Build, Major = versionInfo.Major, Minor = versionInfo.Minor, Revision = versionInfo.Revision };
        }

        /// <summary>
        /// Recupera a versão da aplicação atual.
        /// </summary>
        /// <returns>Retorna um objeto do tipo <see cref="VersaoApp"/> informando os dados da versão atual da aplicação.</returns>
        public static VersaoApp RecuperaVersaoCorrente()
        {
            // pegando a assembly que foi carregada no app domain do webserver
            Assembly assembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => { return a.GetName().Name.Equals("WSLinear"); });
            // When no assembly with that name is loaded in the current domain the result is null,
            // so callers of this method and of Criar(string) may receive null.
            if (assembly != null)
            {
                return VersaoApp.Criar(assembly.GetName().Version);
            }
            return null;
        }

        public static VersaoApp Criar(string versao)
        {
            try
            {
                if (!String.IsNullOrEmpty(versao))
                {
                    // Only the first four parts are read and extra parts are ignored; a part that
                    // is not an integer leaves its field at 0 through TryParse, so "1.x.3.4" gives
                    // 1.0.3.4.
                    string[] valores = versao.Split('.');
                    int major, minor, build, revision;
                    int.TryParse(valores[0], out major);
                    int.TryParse(valores[1], out minor);
                    int.TryParse(valores[2], out build);
                    int.TryParse(valores[3], out revision);

                    return new VersaoApp() { Major = major, Minor = minor, BuildNumber = build, Revision = revision };
                }
                else
                {
                    return VersaoApp.RecuperaVersaoCorrente();
                }
            }
            catch (IndexOutOfRangeException)
            {
                // Fewer than four parts, such as "1.2", make valores[2] throw, and the current
                // assembly version is returned instead.
                return VersaoApp.RecuperaVersaoCorrente();
            }
            catch (Exception)
            {

                throw;
            }
        }

        public bool Equals(VersaoApp other)
        {
            // Only the four numeric fields are compared, so separate instances with equal parts
            // are equal.
            return other.Major == Major &&
                other.Minor == Minor &&
                other.BuildNumber == BuildNumber &&
                other.Revision == Revision;
        }
        public override string ToString()
        {
            return String.Format("{0}.{1}.{2}.{3}", this.Major, this.Minor, this.BuildNumber, this.Revision);
        }
    }
}
