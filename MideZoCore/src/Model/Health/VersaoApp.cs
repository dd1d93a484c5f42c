/*
 * Holds a four-part version that is serialized as major, minor, build_number and revision. The
 * constructor is private, so instances come only from the static factories. They are built either
 * from a System.Version or from a dotted string, and any string that cannot be used falls back to
 * the executing assembly's version.
 */
using System;
using System.Reflection;
using System.Runtime.Serialization;

namespace MideZo.Core.Model.Health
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

    private VersaoApp()
    {

    }

    public static VersaoApp Criar(Version versionInfo)
    {
      return new VersaoApp()
      {
        BuildNumber = versionInfo.Build,
        Major = versionInfo.Major,
        Minor = versionInfo.Minor,
        Revision = versionInfo.Revision
      };
    }

    /// <summary>
    /// Returns null when the executing assembly's name carries no version.
    /// </summary>
    public static VersaoApp RecuperaVersaoCorrente()
    {
      System.Version version = Assembly.GetExecutingAssembly().GetName().Version;

      if (version != null)
      {
        return VersaoApp.Criar(version);
      }
      else
        return null;
    }

    public static VersaoApp Criar(string versao)
    {
      try
      {
        if (!String.IsNullOrEmpty(versao) && versao != "0")
        {
          string[] versaoPart = versao.Split('.');

          int parse;
          int.TryParse(versaoPart[0], out parse);
          int major = parse;

          int.TryParse(versaoPart.Length > 1 ? versaoPart[1] : null, out parse);
          int minor = parse;

          int.TryParse(versaoPart.Length > 2 ? versaoPart[2] : null, out parse);
          int build = parse;

          int.TryParse(versaoPart.Length > 3 ? versaoPart[3] : null, out parse);
          int revision = parse;

          return new VersaoApp()
          {
            Major = major,
            Minor = minor,
            BuildNumber = build,
            Revision = revision
          };
        }

        return VersaoApp.RecuperaVersaoCorrente();
      }
      catch (IndexOutOfRangeException)
      {
        return VersaoApp.RecuperaVersaoCorrente();
      }
      catch
      {
        throw;
      }
    }

    /// <summary>
    /// Two versions are equal only when all four parts match one by one.
    /// </summary>
    public bool Equals(VersaoApp other)
    {
      return other.Major == this.Major && other.Minor == this.Minor && other.BuildNumber == this.BuildNumber && other.Revision == this.Revision;
    }

    public override string ToString()
    {
      return string.Format(@"{0}.{1}.{2}.{3}", Major, Minor, BuildNumber, Revision);
    }
  }
}
