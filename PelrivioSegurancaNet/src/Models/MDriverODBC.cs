/*
 * Builds, on first access, a cached list of MySQL ODBC driver entries. Each entry has a version
 * number, a driver name, a DLL path under the repository's DLL folder and an installed flag.
 * RecuperaDriver then picks an entry by version from that list. Because the paths and the
 * installed checks are read only when the list is built, ControllerRepositorio.Ini must be ready
 * before the first access.
 */
using System.Collections.Generic;
using System.Linq;

using Pelrivio.Seguranca.Net.ClassesInternas;

namespace Pelrivio.Seguranca.Net.Models
{
    public class MDriverODBC
    {
        /// <summary>
        /// These registry key paths under ODBCINST.INI are exposed as constants. The list below
        /// does not read them.
        /// </summary>
        public const string PathBaseDriverOdbc32 = @"Software\ODBC\ODBCINST.INI\";
        public const string PathBaseDriverOdbc64 = @"Software\Wow6432Node\ODBC\ODBCINST.INI\";

        /// <summary>
        /// Shared by all callers and filled only once, so later changes to RepositorioDLL or to
        /// what is installed do not show up in it.
        /// </summary>
        private static List<MDriverODBC> _listaDriver;

        public static List<MDriverODBC> ListaDriverOdbc
        {
            get
            {
                if (_listaDriver == null)
                {
                    _listaDriver = new List<MDriverODBC>();
                    var nameOdbc3 = "MySQL ODBC 3.51 Driver";
                    var nameOdbc5 = "MySQL ODBC 5.1 Driver";
                    var nameOdbc8Ansi = "MySQL ODBC 8.0 ANSI Driver";

                    // A placeholder with Versao -1 and the name "null" reuses the 3.51 DLL path
                    // and its installed check, so that RecuperaDriver() with no argument returns
                    // this entry rather than null.
                    var mDriver = new MDriverODBC
                    {
                        Versao = -1,
                        Name = "null",
                        Driver = $"{ControllerRepositorio.Ini.RepositorioDLL}dll\\myodbc3.dll",
                        Instalado = ControllerFuncoes.VerificaAppInstalado("odbc 3.51"),
                    };
                    _listaDriver.Add(mDriver);

                    mDriver = new MDriverODBC
                    {
                        Versao = 3,
                        Name = nameOdbc3,
                        Driver = $"{ControllerRepositorio.Ini.RepositorioDLL}dll\\myodbc3.dll",
                        Instalado = ControllerFuncoes.VerificaAppInstalado("odbc 3.51")
                    };
                    _listaDriver.Add(mDriver);
                    mDriver = new MDriverODBC
                    {
                        Versao = 5,
                        Name = nameOdbc5,
                        Driver = $"{ControllerRepositorio.Ini.RepositorioDLL}dll\\myodbc5.dll",
                        Instalado = ControllerFuncoes.VerificaAppInstalado("odbc 5")
                    };
                    _listaDriver.Add(mDriver);
                    mDriver = new MDriverODBC
                    {
                        Versao = 8,
                        Name = nameOdbc8Ansi,
                        Driver = $"{ControllerRepositorio.Ini.RepositorioDLL}dll\\myodbc8w.dll",
                        Instalado = ControllerFuncoes.VerificaAppInstalado("odbc 8")
                    };
                    _listaDriver.Add(mDriver);
                }
                return _listaDriver;
            }
        }

        public int Versao { get; set; }

        public string Name { get; set; }

        public string Driver { get; set; }

        public bool Instalado { get; set; }

        /// <summary>
        /// Versions -1, 3, 5 and 8 each match one entry; any other value, such as 4, gives null.
        /// </summary>
        public static MDriverODBC RecuperaDriver(int versao_ = -1) =>
            ListaDriverOdbc.Where(p => p.Versao == versao_).FirstOrDefault();
    }
}
