/*
 * Finds the VelriVel.ini settings file and the DLL repository folder it names. It then starts a
 * security library from that folder, copies the library's connection settings into
 * Repositorio.Ini, checks the database connection and creates default users. Start is the entry
 * point. It calls CaminhoRepositorio, which gets the ini folder from RetornaAppPath (walking up
 * folders through FindArquivoIni), reads or writes the RepositorioDLL key, and caches the result
 * in a static field. Problems are shown in message boxes, and an empty repository path ends the
 * process.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

using EvneNex.DB;
using static System.String;

namespace EvneNex
{
    public class VelriVelIni
    {
        /// <summary>
        /// Cached result of CaminhoRepositorio, kept with a trailing backslash. It is set to empty
        /// after a failure, so the next call searches again instead of reusing the failure.
        /// </summary>
        private static string _caminhoRepositorio;

        /// <summary>
        /// path_ only changes the app path passed to the security library. The repository lookup
        /// always searches from RetornaAppPath(null).
        /// </summary>
        public static void Start(string path_ = null)
        {
            try
            {
                var velrivelIniPath = CaminhoRepositorio();

                if (IsNullOrEmpty(velrivelIniPath))
                {
                    #region Net46

                    // Ends the process with exit code 0, so no later step runs without a
                    // repository folder.
                    Environment.Exit(0);

                    #endregion
                }

                // The repository path already ends in a backslash, so this checks
                // "<repository>\dll\Linear.Seguranca.Net.dll".
                if (!System.IO.File.Exists(velrivelIniPath + "dll\\Linear.Seguranca.Net.dll"))
                {
                    throw new MonitorException(
                        "Não é possível iniciar o sistema, arquivo Linear.Seguranca.Net.dll não foi encontrado," +
                        " verifique a chave RepositorioDLL do arquivo VelriVel.ini.");
                }

                var appPath = RetornaAppPath(path_);

                // If validation fails, the library reference is cleared and Start returns without
                // reporting anything, leaving ConfiguracoesCarregadas unchanged.
                if (!Repositorio.LinearSeguranca.ValidaVelriVelIni(appPath))
                {
                    Repositorio.LinearSeguranca = null;
                    return;
                }

                Repositorio.LinearSeguranca.StartVelriVelIni(appPath);

                // The library reference is checked again after the start call, before any of its
                // settings are read.
                if (Repositorio.LinearSeguranca is null)
                {
                    throw new MonitorException(
                        "Não foi possível iniciar a Linear.Seguranca.Net.dll, verifique com o suporte técnico.");
                }

                // The library's settings are copied before the connection test, and the error
                // message below reports the copied Servidor, NomeBanco and PortaBanco values.
                // BDesenv and BValidacao become AmbienteDesenvolvimento and AmbienteValidacao.
                Repositorio.ConfiguracoesCarregadas = true;
                Repositorio.Ini.Servidor = Repositorio.LinearSeguranca.Ini.Servidor;
                Repositorio.Ini.NomeBanco = Repositorio.LinearSeguranca.Ini.NomeBanco;
                Repositorio.Ini.AppPath = Repositorio.LinearSeguranca.Ini.AppPath;
                Repositorio.Ini.LinearCloud = Repositorio.LinearSeguranca.Ini.LinearCloud;
                Repositorio.Ini.CaminhoMonitor = Repositorio.LinearSeguranca.Ini.CaminhoMonitor;
                Repositorio.Ini.CaminhoPainelWs = Repositorio.LinearSeguranca.Ini.CaminhoPainelWs;
                Repositorio.Ini.AmbienteDesenvolvimento = Repositorio.LinearSeguranca.Ini.BDesenv;
                Repositorio.Ini.AmbienteValidacao = Repositorio.LinearSeguranca.Ini.BValidacao;
                Repositorio.Ini.PortaBanco = Repositorio.LinearSeguranca.Ini.PortaBanco;
                Repositorio.Ini.NomeBancoRepositorio = Repositorio.LinearSeguranca.Ini.NomeBancoRepositorio;
                Repositorio.Ini.Engine = Repositorio.LinearSeguranca.Ini.Engine;
                if (!DBHelper.TestarConexaoBancoDados())
                {
                    throw new Exception("Configurações de conexão inválidas: Servidor: " + Repositorio.Ini.Servidor +
                                        "|NomeBanco: " + Repositorio.Ini.NomeBanco + "|Porta: " + Repositorio.Ini.PortaBanco);
                }
                // Default users are created only after the connection test has passed.
                Repositorio.LinearSeguranca.Helper.CriarUsuariosPadrao();
            }
            catch (UnauthorizedAccessException exInvalidOp_)
            {
                // In this catch, ConfiguracoesCarregadas ends up true only when the library
                // reference is null. Logging through DBHelper is attempted only when the reference
                // is set.
                Repositorio.ConfiguracoesCarregadas = Repositorio.LinearSeguranca == null;
                if (Repositorio.LinearSeguranca != null)
                {
                    DBHelper.TrataErroLog(exInvalidOp_, MethodBase.GetCurrentMethod(), null);
                }
            }

            #region Net46

            catch (Exception ex)
            {
                // Any other exception from the steps above, including the connection failure, is
                // shown to the user and not rethrown.
                Repositorio.ConfiguracoesCarregadas = Repositorio.LinearSeguranca == null;
                MessageBox.Show(ex.Message, "Atenção - Exemplo Software - 3", MessageBoxButtons.OK,
                                MessageBoxIcon.Warning);
            }

            #endregion
        }


        /// <summary>
        /// Adds one trailing backslash if it is missing, for example "C:\App" becomes "C:\App\". A
        /// null argument throws on EndsWith.
        /// </summary>
        private static string AjustaPath(string caminho_)
        {
            if (!caminho_.EndsWith("\\"))
            {
                caminho_ = $@"{caminho_}\";
            }

            return caminho_;
        }

        /// <summary>
        /// Walks up from the given folder, dropping one segment per pass, until a folder holding
        /// VelriVel.ini is found. Returns null if none is found. For example, "C:\A\B\" is split
        /// into "C:", "A", "B" and "". The passes then check "C:\A\B\" twice (once with the empty
        /// segment, once after it is removed), then "C:\A\", then "C:\".
        /// </summary>
        private static string FindArquivoIni(string pathTemp_)
        {
            var arrCaminhoArquivo = pathTemp_.Split('\\', '/').ToList();

            do
            {
                var strCaminho = "";
                // Reset so that a search that empties the segment list without finding the file
                // returns null.
                pathTemp_ = null;
                foreach (var strPartCaminho in arrCaminhoArquivo)
                {
                    strCaminho += strPartCaminho;

                    // An empty segment from a doubled or trailing separator adds nothing, because
                    // the string already ends in a backslash.
                    if (!strCaminho.EndsWith("\\"))
                    {
                        strCaminho += "\\";
                    }
                }

                if (System.IO.File.Exists($@"{strCaminho}\VelriVel.ini"))
                {
                    pathTemp_ = strCaminho;
                    break;
                }
				
                arrCaminhoArquivo.RemoveAt(arrCaminhoArquivo.Count - 1);
            } while (arrCaminhoArquivo.Count > 0);

            return pathTemp_;
        }

        /// <summary>
        /// A non-empty path_ is not searched, only given a trailing backslash. If the search finds
        /// nothing, the base directory is used, so the result always ends in a backslash.
        /// </summary>
        public static string RetornaAppPath(string path_)
        {
            if (string.IsNullOrEmpty(path_))
            {
                path_ = AppDomain.CurrentDomain.BaseDirectory ;

                // On machines whose name contains DESENV, runs from build or project folders are
                // redirected to Projetos\Velrivel\ on the same drive.
                if (Environment.MachineName.Contains("DESENV"))
                {
                    // GetPathRoot gives the drive root, for example "C:\". A match below therefore
                    // turns "C:\src\bin\Debug\" into "C:\Projetos\Velrivel\". The checks are
                    // case-insensitive because they compare upper-case text.
                    var strDrive = System.IO.Path.GetPathRoot(path_);

                    if (path_.ToUpper().Contains("DEBUG") ||
                        path_.ToUpper().Contains("RELEASE") ||
                        path_.ToUpper().Contains("PROJETOS") ||
                        path_.ToUpper().Contains("VB98"))
                    {
                        path_ = $@"{strDrive}Projetos\Velrivel\";
                    }
                }

                // The redirected folder is still searched upward, so the ini may be found in one
                // of its parent folders.
                path_ = FindArquivoIni(path_);
            }

            if (string.IsNullOrEmpty(path_))
            {
                path_  = AppDomain.CurrentDomain.BaseDirectory ;
            }

            return AjustaPath(path_);
        }

        /// <summary>
        /// Makes sure a dll subfolder exists, then deletes the three named DLLs from the repository
        /// root only, not from the subfolder. Any error here is swallowed.
        /// </summary>
        private static void CopiarArquivos(string path_)
        {
            try
            {
                var strCaminhoDLL = path_ + "dll";

                if (!System.IO.Directory.Exists(strCaminhoDLL))
                {
                    System.IO.Directory.CreateDirectory(strCaminhoDLL);
                }

                strCaminhoDLL = AjustaPath(strCaminhoDLL);

                if (System.IO.File.Exists(path_ + "MySql.Data.dll"))
                {
                    System.IO.File.Delete(path_ + "MySql.Data.dll");
                }

                if (System.IO.File.Exists(path_ + "Linear.Core.Net.dll"))
                {
                    System.IO.File.Delete(path_ + "Linear.Core.Net.dll");
                }

                if (System.IO.File.Exists(path_ + "Linear.Seguranca.Net.dll"))
                {
                    System.IO.File.Delete(path_ + "Linear.Seguranca.Net.dll");
                }
            }
            catch
            {
                // ignored
            }
        }

        /// <summary>
        /// Only MonitorException is caught here. Other errors, such as a failed dynamic member
        /// call, go to the caller and leave the cache unset.
        /// </summary>
        public static string CaminhoRepositorio()
        {
            if (!IsNullOrEmpty(_caminhoRepositorio))
            {
                return _caminhoRepositorio;
            }

            string strRepositorio;

            try
            {
                var strVelriVelIni = RetornaAppPath(null);

                if (IsNullOrEmpty(strVelriVelIni))
                {
                    throw new MonitorException(@"Arquivo VelriVel.ini não localizado, verifique.");
                }

                var strCaminhoLincensa = $@"{strVelriVelIni}{@"VelriVel.ini"}";

                // The loop stops when the ini appears, when the security DLL is gone, or when the
                // library's ValidaVelriVelIni returns false. A null assembly throws. The Funcoes
                // member is resolved at runtime through dynamic.
                while (!System.IO.File.Exists(strCaminhoLincensa) &&
                       System.IO.File.Exists(strVelriVelIni + @"dll\Linear.Seguranca.Net.dll"))
                {
                    dynamic assembly =
                        DBHelper.RecuperaAssembly(strVelriVelIni + @"dll\Linear.Seguranca.Net.dll",
                                                  @"Pelrivio.Seguranca.Net.Library");

                    if (assembly == null)
                    {
                        throw new MonitorException("Arquivo VelriVel.ini não localizado no diretório: " +
                                                   strCaminhoLincensa + ", verifique.");
                    }

                    if (!assembly.Funcoes.ValidaVelriVelIni(strVelriVelIni))
                    {
                        break;
                    }
                }

                var fArquivoIni = new EvneNex.DB.ArquivoIni(strCaminhoLincensa);
                // Reads RepositorioDLL from the Settings section, defaulting to empty. When the
                // key is empty, the ini's own folder is written back as its value and used.
                strRepositorio = fArquivoIni.Read("RepositorioDLL", "Settings", "");

                if (IsNullOrEmpty(strRepositorio))
                {
                    fArquivoIni.Write("RepositorioDLL", strVelriVelIni, "Settings");
                    strRepositorio = strVelriVelIni;
                }

                // A relative RepositorioDLL (e.g. ".") is taken from the ini's own folder.
                strRepositorio = System.IO.Path.Combine(strVelriVelIni, strRepositorio);

                // An absolute RepositorioDLL value replaces the ini folder entirely in
                // Path.Combine.
                if (!System.IO.Directory.Exists(strRepositorio))
                {
                    throw new MonitorException("Diretório: " + strRepositorio +
                                               ",apontado na chave: RepositorioDLL do arquivo VelriVel.ini não existe, verifique.");
                }

                strRepositorio = AjustaPath(strRepositorio);
                CopiarArquivos(strRepositorio);
            }
            catch (MonitorException mex)
            {
                // After the message is shown, the cache becomes empty, which makes Start end the
                // process.
                strRepositorio = Empty;
                MessageBox.Show(mex.Message, "Atenção - Exemplo Software - 1", MessageBoxButtons.OK,
                                MessageBoxIcon.Exclamation);
            }

            _caminhoRepositorio = strRepositorio;
            return _caminhoRepositorio;
        }
    }
}
