/*
 * Reads and validates the VelriVel.ini configuration, loads its settings into the shared
 * ControllerRepositorio.Ini state, and checks for or installs the Windows dependencies that the
 * ODBC database connection needs. ValidaVelriVelIni and StartVelriVelIni both assign the static
 * _arquivoIni path that the lazily created IniFile reader uses, so one of them must run before the
 * first IniFile access, because the reader is built once from whatever path is held then. The
 * install helpers detect software by searching display names under the machine-wide Uninstall
 * registry key. They run silent installers taken from a given folder or its dll subfolder, and
 * then import an ODBC pooling .reg file. Criptografar and Descriptografar are a matched AES pair
 * over UTF-16 text carried as Base64.
 */
namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    using Forms;
    using Pelrivio.Seguranca.Net.Models;
    using Microsoft.Win32;
    using System;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Security.Cryptography;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;

    internal class ControllerFuncoes
    {
        /// <summary>
        /// Full path of the INI file, built as AjustaPath(directory) plus the file name, so C:\App
        /// becomes C:\App\VelriVel.ini.
        /// </summary>
        private static string _arquivoIni = string.Empty;
        /// <summary>
        /// Cached reader, created on first use by IniFile and then reused for every later read and
        /// write.
        /// </summary>
        private static IntRecuperaIni _iniFile = null;

        #region DLLS

        /// <summary>
        /// These Win32 imports are used only by Is64Bit, to find out whether a 32-bit process is
        /// running on 64-bit Windows.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern IntPtr GetCurrentProcess();

        [DllImport("kernel32.dll")]
        private static extern IntPtr GetModuleHandle(string moduleName);

        [DllImport("kernel32", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
        private static extern IntPtr GetProcAddress(IntPtr hModule, string procName);

        [DllImport("kernel32.dll", CallingConvention = CallingConvention.Winapi, SetLastError = true)]
        private static extern bool IsWow64Process([In] IntPtr hProcess, [MarshalAs(UnmanagedType.Bool), Out] out bool wow64Process);

        #endregion DLLS

        #region Instância do arquivo INI por demanda.

        private static IntRecuperaIni IniFile
        {
            get
            {
                // The reader is built once from the path held at that moment, so later assignments
                // to _arquivoIni do not change which file it uses.
                if (_iniFile == null)
                    _iniFile = new IntRecuperaIni(_arquivoIni);
                return _iniFile;
            }
        }

        #endregion Instância do arquivo INI por demanda.

        #region Valida e inicia o diretório e arquivo do ini [VelriVel.Ini].

        /// <summary>
        /// Checks that VelriVel.ini exists in the given directory and that its required Settings
        /// keys are valid, and returns true only when every check passes. If the file is missing,
        /// the user may create it with frmCriarArquivoIni. If a key check fails, the user may edit
        /// the file, and validation then starts again from the top, repeating until the file
        /// validates or the user declines.
        /// </summary>
        public static bool ValidaVelriVelIni(string caminhoIni_)
        {
            var diretorio = AjustaPath(caminhoIni_);

            bool retorno;
            // Each pass revalidates from scratch. Only the continue in the catch starts another
            // pass, and every other path reaches a break.
            while (true)
            {
                try
                {
                    ControllerRepositorio.Ini.NomeArquivoIni = @"VelriVel.ini";
                    _arquivoIni = string.Format("{0}{1}", diretorio, ControllerRepositorio.Ini.NomeArquivoIni);

                    // Declining creation returns false without raising. Accepting opens the form,
                    // and if the file still does not exist afterwards, the exception below reports
                    // it.
                    if (!File.Exists(_arquivoIni))
                    {
                        if (
                            MessageBox.Show(
                                @"Arquivo VelriVel.ini não localizado no diretório: ('" + diretorio + "').\nDeseja criar agora?",
                                @"Pelrivio Sistemas - Atenção", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                        {

                            using (var frm = new frmCriarArquivoIni(diretorio))
                                frm.ShowDialog();

                            // This message ends with a period rather than a space, so the catch
                            // only shows it and does not offer to adjust the file.
                            if (!File.Exists(_arquivoIni))
                                throw new Exception(string.Format(@"Arquivo VelriVel.ini não localizado no diretório: ('" + diretorio + "').\nO sistema não será iniciado."));
                        }
                        else
                        {
                            retorno = false;
                            break;
                        }
                    }

                    // All values come from the Settings section. LINEARCLOUD counts as enabled
                    // only when it is exactly SIM, because string.Equals is case-sensitive.
                    var repositorioDll = IniFile.Read("RepositorioDLL", "Settings");
                    var PelrivioCloud = IniFile.Read("LINEARCLOUD", "Settings").Equals("SIM");
                    var provider = IniFile.Read("provider", "Settings");
                    var bancoDados = IniFile.Read("nomebanco", "Settings");
                    var porta = IniFile.Read("porta", "Settings");

                    if (string.IsNullOrEmpty(repositorioDll))
                        throw new Exception(@"Caminho do repositório das DLL(S) não definido no arquivo de configuração (INI). ");

                    if (string.IsNullOrEmpty(provider))
                        throw new Exception(@"Provider não definido no arquivo de configuração (INI). ");

                    if (string.IsNullOrEmpty(bancoDados))
                        throw new Exception(@"Banco de dados não definido no arquivo de configuração (INI). ");

                    if (string.IsNullOrEmpty(porta))
                        throw new Exception(@"Porta do banco de dados não definida no arquivo de configuração (INI). ");

                    // When cloud is enabled, the database name is lowercased before comparison, so
                    // any casing of velrivel is rejected.
                    if (PelrivioCloud && bancoDados.ToLower().Equals(@"velrivel"))
                        throw new Exception(@"Pelrivio Cloud habilitado, não será possível informar o banco de dados com nome VelriVel, verifique o arquivo de configuração (INI). ");

                    // Path.Combine resolves a relative RepositorioDLL against the INI directory,
                    // while an absolute value replaces that directory entirely.
                    if (!Directory.Exists(Path.Combine(diretorio, repositorioDll)))
                        throw new Exception(@"Diretório Repositório de dll(s) do sistema não existe, verifique. ");

                    retorno = true;
                }
                catch (Exception ex)
                {
                    // A message ending in a space marks a configuration problem the user can fix
                    // in the form. Every key check above throws such a message, while the
                    // missing-file message ends with a period. Any other exception is only shown.
                    var ultimoCaracter = ex.Message.Substring(ex.Message.Length - 1, 1);

                    if (ultimoCaracter.Equals(@" "))
                    {
                        if (
                           MessageBox.Show(ex.Message + "\nDeseja ajustar agora?",
                           @"Pelrivio Sistemas - Atenção", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.Yes)
                        {
                            using (var frm = new frmCriarArquivoIni(diretorio))
                                frm.ShowDialog();
                            // Restarts the loop so the edited file is validated again.
                            continue;
                        }
                    }
                    else
                    {
                        MessageBox.Show(ex.Message, @"Pelrivio Sistemas - Atenção", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }

                    // Reached when the user declines to adjust or the error is not one the form
                    // can fix. The break after the catch then ends the loop.
                    retorno = false;
                }

                break;
            }

            return retorno;
        }

        /// <summary>
        /// Calls InstanciaProjeto and then fills ControllerRepositorio.Ini from VelriVel.ini.
        /// Defaults for missing path keys are written back to the file. The server and database are
        /// then checked before ProcedureKillConexaoMonitor runs. Every exception is swallowed, so
        /// callers get no failure signal and see only the Ini fields set before the failure.
        /// </summary>
        public static void StartVelriVelIni(string caminhoIni_)
        {
            ControllerRepositorio.Ini.InstanciaProjeto();
            
            try
            {
                ControllerRepositorio.Ini.NomeArquivoIni = @"VelriVel.ini";
                ControllerRepositorio.Ini.AppPath = AjustaPath(caminhoIni_);
                _arquivoIni = string.Format(@"{0}{1}", ControllerRepositorio.Ini.AppPath, ControllerRepositorio.Ini.NomeArquivoIni);

                ControllerRepositorio.Ini.PelrivioCloud = IniFile.Read("LINEARCLOUD", "Settings").Equals(@"SIM");
                ControllerRepositorio.Ini.RepositorioDLL = IniFile.Read("RepositorioDLL", "Settings");

                // An empty RepositorioDLL defaults to the application directory and is saved to
                // the INI, so later runs read it directly.
                if (string.IsNullOrEmpty(ControllerRepositorio.Ini.RepositorioDLL))
                {
                    ControllerRepositorio.Ini.RepositorioDLL = ControllerRepositorio.Ini.AppPath;
                    ControllerRepositorio.Ini.RepositorioDLL = AjustaPath(ControllerRepositorio.Ini.RepositorioDLL);
                    IniFile.Write("RepositorioDLL", ControllerRepositorio.Ini.RepositorioDLL, @"Settings");
                }

                ControllerRepositorio.Ini.Servidor = IniFile.Read("provider", "Settings");
                ControllerRepositorio.Ini.NomeBanco = IniFile.Read("nomebanco", "Settings");
                ControllerRepositorio.Ini.PortaBanco = IniFile.Read("porta", "Settings");

                // PelrivioOS is set only when the upper-cased username equals the fixed value and
                // the server is one of the hosts accepted by HostBeltaroOS. Otherwise it keeps the
                // value it already had.
                if (IniFile.Read("username", "Settings").ToUpper().Equals("LNROS") && HostBeltaroOS(ControllerRepositorio.Ini.Servidor))
                    ControllerRepositorio.Ini.PelrivioOS = true;

                // The BDESENV and BVALIDACAO flags are read only on machines whose name contains
                // DESENV (case-sensitive); elsewhere they stay unchanged.
                if (Environment.MachineName.Contains("DESENV"))
                {
                    ControllerRepositorio.Ini.BDesenv = IniFile.Read("BDESENV", "Settings").Equals("SIM");
                    ControllerRepositorio.Ini.BValidacao = IniFile.Read("BVALIDACAO", "Settings").Equals("SIM");
                }

                ControllerRepositorio.Ini.CaminhoRel = IniFile.Read("Caminhorel", "Settings");

                // The default report path is built from RepositorioDLL, so C:\App\ gives
                // C:\App\Relatorios\, which is then written back to the INI.
                if (string.IsNullOrEmpty(ControllerRepositorio.Ini.CaminhoRel))
                {
                    ControllerRepositorio.Ini.CaminhoRel = AjustaPath(ControllerRepositorio.Ini.RepositorioDLL) + @"Relatorios";
                    ControllerRepositorio.Ini.CaminhoRel = AjustaPath(ControllerRepositorio.Ini.CaminhoRel);
                    IniFile.Write("CaminhoRel", ControllerRepositorio.Ini.CaminhoRel, @"Settings");
                }

                ControllerRepositorio.Ini.CaminhoMonitor = IniFile.Read("CaminhoMonitor", "Settings");

                if (string.IsNullOrEmpty(ControllerRepositorio.Ini.CaminhoMonitor))
                {
                    ControllerRepositorio.Ini.CaminhoMonitor = ControllerRepositorio.Ini.AppPath;
                    ControllerRepositorio.Ini.CaminhoMonitor = AjustaPath(ControllerRepositorio.Ini.CaminhoMonitor);
                    IniFile.Write("CaminhoMonitor", ControllerRepositorio.Ini.CaminhoMonitor, @"Settings");
                }

                ControllerRepositorio.Ini.CaminhoPainelWs = IniFile.Read("CaminhoPainelWs", "Settings");

                if (string.IsNullOrEmpty(ControllerRepositorio.Ini.CaminhoPainelWs))
                {
                    // AppPath already ends in a backslash, so C:\App\ gives C:\App\Painel
                    // WSPelrivio\.
                    ControllerRepositorio.Ini.CaminhoPainelWs = ControllerRepositorio.Ini.AppPath + @"Painel WSPelrivio";
                    ControllerRepositorio.Ini.CaminhoPainelWs = AjustaPath(ControllerRepositorio.Ini.CaminhoPainelWs);
                    IniFile.Write("CaminhoPainelWs", ControllerRepositorio.Ini.CaminhoPainelWs, @"Settings");
                }

                // The server is first tested against the mysql database, and then the configured
                // database must exist. If either check fails, the method returns before
                // ProcedureKillConexaoMonitor runs.
                if (!ControllerHelper.TestarConexaoporParametro(ControllerRepositorio.Ini.Servidor, @"mysql", ControllerRepositorio.Ini.PortaBanco,
                    ControllerRepositorio.Ini.PelrivioCloud, ControllerRepositorio.Ini.PelrivioOS))
                    return;

                if (!ControllerHelper.ExisteBancoDados(ControllerRepositorio.Ini.Servidor, ControllerRepositorio.Ini.NomeBanco, ControllerRepositorio.Ini.PortaBanco,
                    ControllerRepositorio.Ini.PelrivioCloud, ControllerRepositorio.Ini.PelrivioOS))
                    return;

                ControllerHelper.ProcedureKillConexaoMonitor();
            }
            catch
            {
                // ignored
            }
        }

        #endregion Valida e inicia o diretório e arquivo do ini [VelriVel.Ini].

        #region Função para verificar se o sistema é 32 ou 64bts.

        /// <summary>
        /// Returns true for a 64-bit process, or for a 32-bit process running under WOW64, which
        /// means the OS is 64-bit.
        /// </summary>
        public static bool Is64Bit()
        {
            // Se INTPTR for (8), está em 64bits.
            if (IntPtr.Size == 8)
                return true;

            var hModule = GetModuleHandle(@"kernel32");
            if (hModule != IntPtr.Zero)
            {
                // IsWow64Process is called only when kernel32 exports it, so the import is never
                // invoked where that entry point is absent.
                var procAddress = GetProcAddress(hModule, @"IsWow64Process");

                if (procAddress != IntPtr.Zero)
                    if (IsWow64Process(GetCurrentProcess(), out var wow) & wow)
                        return true;
            }

            return false;
        }

        #endregion Funcao para verificar se o sistema é 32 ou 64bts.

        #region Hosting BeltaroOS

        /// <summary>
        /// Returns true only for an exact, case-sensitive match against the fixed host names and
        /// addresses below. Any other value gives false, including null or the same host in
        /// different casing.
        /// </summary>
        private static bool HostBeltaroOS(string servidor_)
        {
            switch (servidor_)
            {
                case @"bd.fornecedor.example":
                case @"rds.fornecedor.example":
                case @"bdaws.fornecedor.example":
                case @"10.0.10.250":
                case @"10.0.250.73":

                    return true;

                default:

                    return false;
            }
        }
        #endregion Hosting BeltaroOS

        /// <summary>
        /// Função que recupera qualquer dll pelo namepace.
        /// </summary>
        public object RecuperaAssembly(string pathDll, string nameSpace_, bool retornaErro_ = true)
        {
            // Returns null on every failure. With retornaErro_ true, a missing file or type raises
            // an exception, and the catch below logs it. With false, a missing file returns null
            // without logging, while a missing type makes GetType return null, so CreateInstance
            // throws and that is logged.
            object retorno = null;

            try
            {
                var arquivo = new FileInfo(pathDll);

                if (!arquivo.Exists)
                {
                    if (retornaErro_)
                        throw new Exception("Dll: " + pathDll + " não encontrada no local especificado.");
                    else
                        return null;
                }

                var asm = Assembly.LoadFrom(arquivo.FullName);
                // nameSpace_ must be a full type name, and the type needs a public parameterless
                // constructor for Activator.CreateInstance to build it.
                retorno = Activator.CreateInstance(asm.GetType(nameSpace_, retornaErro_));
            }
            catch (Exception ex)
            {
                retorno = null;

                ControllerLog.Excecao(ex, MethodBase.GetCurrentMethod(), "Path: " + pathDll + "|NameSpace: " + nameSpace_);
            }

            return retorno;
        }

        /// <summary>
        /// Ajusta o diretório para concatenar o nome do arquivo
        /// </summary>
        public static string AjustaPath(string caminho_)
        {
            // Appends a backslash only when one is missing, so both C:\App and C:\App\ give
            // C:\App\. caminho_ must not be null.
            if (!caminho_.EndsWith(@"\"))
                caminho_ = string.Format(@"{0}\", caminho_);

            return caminho_;
        }

        /// <summary> Apenas valores numericos nos campos. </summary>
        public static void ObrigaNumero(KeyPressEventArgs e)
        {
            // Digits and character code 8 pass through. Every other key is marked Handled, so the
            // control discards it.
            if (!char.IsDigit(e.KeyChar) && e.KeyChar != 8)
                e.Handled = true;
        }

        /// <summary> Seleciona o texto contido dentro do controle informado </summary>
        public static void SelecionaCampo(MaskedTextBox controle_)
        {
            // Starting at 0 with the full text length selects the whole content.
            controle_.SelectionStart = 0;
            controle_.SelectionLength = controle_.Text.Length;
        }

        /// <summary> Seleciona o texto contido dentro do controle informado </summary>
        public static void SelecionaCampo(TextBox controle_)
        {
            controle_.SelectionStart = 0;
            controle_.SelectionLength = controle_.Text.Length;
        }

        /// <summary>
        /// Picks the ODBC driver by trying versions 8, 3 and 5 in that order and taking the first
        /// one whose name appears among installed programs. For example, with only version 5
        /// installed, the first two checks fail and the version-5 driver is returned.
        /// </summary>
        public static MDriverODBC RecuperaDriverODBC()
        {
            // RecuperaDriver(-1) serves as the not-found marker until a version passes the check.
            var retorno = MDriverODBC.RecuperaDriver(-1);

            var odbc = "8,3,5";
            var odbcs = odbc.Split(',');

            for (var i = 0; i < odbcs.Count(); i++)
            {
                var versao = Convert.ToInt32(odbcs[i]);

                var driver = MDriverODBC.RecuperaDriver(versao);

                if (!OdbcInstalado(versao))
                    continue;

                retorno = driver;

                break;
            }

            // Versao is still -1 only when no version passed, so callers get null when no driver
            // is installed.
            if (retorno.Versao.Equals(-1))
                retorno = null;

            return retorno;
        }

        #region Funções para instalar as dependências

        /// <summary>
        /// Maps a version to the text searched in installed program names. 3 and 5 have their own
        /// text, and any other value, including the default 8, searches for odbc 8. Matching is a
        /// case-insensitive substring, so a name containing ODBC 5.3 satisfies odbc 5.
        /// </summary>
        private static bool OdbcInstalado(int versao_ = 8)
        {
            bool retorno;

            switch (versao_)
            {
                case 3:
                    retorno = VerificaAppInstalado("odbc 3.51");
                    break;
                case 5:
                    retorno = VerificaAppInstalado("odbc 5");
                    break;
                default:
                    retorno = VerificaAppInstalado("odbc 8");
                    break;
            }

            return retorno;
        }

        /// <summary>
        /// Runs msiexec to install the package quietly, polls every 250 ms until it exits, and then
        /// waits five more seconds. The exit code is not read, so callers confirm the result
        /// through the registry.
        /// </summary>
        public static void InstalarArquivoMSI(string arquivo_)
        {
            var p = new Process();
            var info = new ProcessStartInfo
            {
                Arguments = "/i \"" + arquivo_ + "\" /q",
                FileName = @"msiexec"
            };
            p.StartInfo = info;
            p.Start();
            while (!p.HasExited)
                Thread.Sleep(250);

            Thread.Sleep(5000);
        }

        /// <summary>
        /// Returns true at once when the x86 Visual C++ 2015-2022 redistributable is already
        /// listed. Otherwise it runs the given installer with -q, waits like InstalarArquivoMSI,
        /// and reports whether the registry now lists the runtime.
        /// </summary>
        public static bool VCRuntimex86(string arquivo_)
        {
            var appInstalado = "C++ 2015-2022 REDISTRIBUTABLE (X86)";

            if (VerificaAppInstalado(appInstalado))
                return true;

            var p = new Process();
            var info = new ProcessStartInfo
            {
                Arguments = @" -q ",
                FileName = arquivo_,
                UseShellExecute = true,
                WindowStyle = ProcessWindowStyle.Normal
            };
            p.StartInfo = info;
            p.Start();

            while (!p.HasExited)
                Thread.Sleep(250);

            Thread.Sleep(5000);

            return VerificaAppInstalado(appInstalado);
        }

        /// <summary>
        /// Imports the ODBC pooling .reg file that matches the OS bitness, and does nothing when no
        /// such file is found. For C:\App on 64-bit Windows it tries C:\App\dll\regKeyOdbc64.reg
        /// and then C:\App\regKeyOdbc64.reg. regedit /s imports without prompts, and the call waits
        /// for regedit to exit.
        /// </summary>
        public static void AtualizaPoolingOdbc(string pathRegistro_)
        {
            pathRegistro_ = AjustaPath(pathRegistro_);
            string arquivoRegistro;

            if (Is64Bit())
                arquivoRegistro = @"regKeyOdbc64.reg";
            else
                arquivoRegistro = @"regKeyOdbc32.reg";

            var pathNovo = pathRegistro_ + @"dll\" + arquivoRegistro;

            if (File.Exists(pathNovo))
                pathRegistro_ = pathNovo;
            else
                pathRegistro_ = pathRegistro_ + arquivoRegistro;

            if (!File.Exists(pathRegistro_))
                return;

            var p = new Process();
            var info = new ProcessStartInfo
            {
                Arguments = "/s \"" + pathRegistro_ + "\"",
                FileName = @"regedit"
            };
            p.StartInfo = info;
            p.Start();
            p.WaitForExit();
        }

        /// <summary>
        /// Encrypts UTF-16 text with AES and returns it as Base64, and returns an empty string for
        /// null or empty input. Key and IV are both derived from the fixed password and salt, so
        /// the same input always gives the same output.
        /// </summary>
        public static string Criptografar(string texto_)
        {
            if (string.IsNullOrEmpty(texto_))
                return "";

            string passwordKey = @"CHAVE_PLACEHOLDER";

            // Descriptografar derives with the same password, salt and order, which is what lets
            // it reverse this output.
            using (var key = new Rfc2898DeriveBytes(passwordKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")))
            {
                byte[] plainBytes = Encoding.Unicode.GetBytes(texto_);

                using (Aes aes = Aes.Create())
                {
                    // Key bytes are taken first and the IV from the following bytes of the same
                    // derivation. With the default AES sizes that means 32 bytes of key, then 16
                    // bytes of IV.
                    aes.Key = key.GetBytes(aes.KeySize / 8);
                    aes.IV = key.GetBytes(aes.BlockSize / 8);

                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        using (CryptoStream cryptoStream = new CryptoStream(memoryStream, aes.CreateEncryptor(), CryptoStreamMode.Write))
                        {
                            cryptoStream.Write(plainBytes, 0, plainBytes.Length);
                            // Closing the crypto stream writes the final padded block into
                            // memoryStream before ToArray reads it.
                            cryptoStream.Close();
                        }

                        texto_ = Convert.ToBase64String(memoryStream.ToArray());
                    }
                }
            }

            return texto_;
        }

        /// <summary>
        /// Reverses Criptografar: decode Base64, decrypt with AES using the same derived key and
        /// IV, then decode UTF-16. Null or empty input returns an empty string, and text that is
        /// not valid Base64 throws from Convert.FromBase64String.
        /// </summary>
        public static string Descriptografar(string texto_)
        {
            if (string.IsNullOrEmpty(texto_))
                return "";

            string passwordKey = @"CHAVE_PLACEHOLDER";

            using (var key = new Rfc2898DeriveBytes(passwordKey, Encoding.ASCII.GetBytes("SALT_PLACEHOLDER")))
            {
                // Base64 never contains spaces, so each space is treated as a '+' that became a
                // space and is restored before decoding.
                texto_ = texto_.Replace(" ", "+");

                byte[] cipherBytes = Convert.FromBase64String(texto_);

                using (Aes aes = Aes.Create())
                {
                    // The key must be derived before the IV, in the same order as Criptografar, or
                    // the bytes will not match.
                    aes.Key = key.GetBytes(aes.KeySize / 8);
                    aes.IV = key.GetBytes(aes.BlockSize / 8);

                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        using (CryptoStream cryptoStream = new CryptoStream(memoryStream, aes.CreateDecryptor(), CryptoStreamMode.Write))
                        {
                            cryptoStream.Write(cipherBytes, 0, cipherBytes.Length);
                            cryptoStream.Close();
                        }

                        texto_ = Encoding.Unicode.GetString(memoryStream.ToArray());
                    }
                }
            }

            return texto_;
        }

        /// <summary>
        /// Performs a case-insensitive substring test after trimming valor_. An empty or blank
        /// valor_ matches any text, because IndexOf returns 0 for an empty string.
        /// </summary>
        public static bool ExisteTextoString(string texto_, string valor_) => (texto_.IndexOf(valor_.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0);

        /// <summary>
        /// Searches the machine-wide Uninstall key for any entry whose DisplayName contains the
        /// given text, and stops at the first match. Entries without a DisplayName are skipped.
        /// Which registry view is read follows the process bitness under Windows registry
        /// redirection.
        /// </summary>
        public static bool VerificaAppInstalado(string nomeAppProgramasRecursos_)
        {
            var subKey = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall";

            var retorno = false;
            using (var key = Registry.LocalMachine.OpenSubKey(subKey))
            {
                foreach (string skName in key.GetSubKeyNames())
                {
                    using (var sk = key.OpenSubKey(skName))
                    {
                        if (sk.GetValue("DisplayName") != null)
                        {
                            if (ExisteTextoString(sk.GetValue("DisplayName").ToString(), nomeAppProgramasRecursos_))
                            {
                                retorno = true;
                                break;
                            }
                        }
                    }
                }
            }

            return retorno;
        }

        /// <summary>
        /// Ensures ODBC 8 is listed as installed. If it is not, pathArquivos_ is run as a command
        /// through cmd /c in a hidden window, and the registry is checked again. Once the driver is
        /// present, the pooling .reg file is imported using pathArquivos_ as its folder.
        /// </summary>
        public static bool InstalarDriverConexaoODBC(string pathArquivos_)
        {
            var appInstalado = @"ODBC 8";

            if (!VerificaAppInstalado(appInstalado))
            {
                var proc = new Process();

                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                proc.StartInfo.CreateNoWindow = true;
                proc.StartInfo.UseShellExecute = false;
                proc.StartInfo.FileName = @"cmd.exe";
                proc.StartInfo.Arguments = @"/c " + pathArquivos_;
                proc.EnableRaisingEvents = true;

                proc.Start();
                proc.WaitForExit();

                if (!VerificaAppInstalado(appInstalado))
                    return false;
            }

            AtualizaPoolingOdbc(pathArquivos_);
            return true;
        }

        /// <summary>
        /// Installs the x86 VC++ runtime unless it is already listed, taking vc_redistx86.exe from
        /// the folder or its dll subfolder. For C:\App it checks C:\App\vc_redistx86.exe and then
        /// C:\App\dll\vc_redistx86.exe. If neither exists, it warns the user and returns false.
        /// </summary>
        public static bool InstalarBibliotecaDriver(string pathArquivos_)
        {
            var vcRuntimeOdbcx86 = @"vc_redistx86.exe";
            var appVcRuntimex86 = @"C++ 2015-2022 REDISTRIBUTABLE (X86)";

            if (VerificaAppInstalado(appVcRuntimex86))
                return true;

            var vcRuntimeOdbc = string.Empty;
            pathArquivos_ = AjustaPath(pathArquivos_);

            if (File.Exists(pathArquivos_ + vcRuntimeOdbcx86))
            {
                vcRuntimeOdbc = pathArquivos_;
            }
            else if (File.Exists(pathArquivos_ + @"dll\" + vcRuntimeOdbcx86))
            {
                vcRuntimeOdbc = pathArquivos_ + @"dll";
            }

            if (string.IsNullOrEmpty(vcRuntimeOdbc))
            {
                MessageBox.Show(@"ATENÇÃO!!!" + Environment.NewLine + @"Os drivers necessários para instalação dos drivers de conexão não estão na pasta correta, verifique com o suporte técnico."
                    , @"Pelrivio Sistemas - Atenção", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }

            vcRuntimeOdbc = AjustaPath(vcRuntimeOdbc);

            // Instala o VC_Runtime
            if (VCRuntimex86(vcRuntimeOdbc + vcRuntimeOdbcx86))
                return true;

            return VerificaAppInstalado(appVcRuntimex86);
        }

        /// <summary>
        /// Installs the MySQL ODBC 8 MSI found in the folder or its dll subfolder. If ODBC 8 is
        /// already listed, it returns true without touching the pooling settings. After installing,
        /// the pooling .reg file is imported from the folder the MSI came from, but only when the
        /// registry now lists ODBC 8.
        /// </summary>
        public static bool InstalarDriverODBC8(string pathArquivos_)
        {
            var odbcMySQL = @"MySQL_odbc8_27_win32.msi";
            var diretorioOdbc = string.Empty;

            if (OdbcInstalado())
                return true;

            pathArquivos_ = AjustaPath(pathArquivos_);

            if (File.Exists(pathArquivos_ + odbcMySQL))
            {
                diretorioOdbc = pathArquivos_;
            }
            else if (File.Exists(pathArquivos_ + @"dll\" + odbcMySQL))
            {
                diretorioOdbc = pathArquivos_ + @"dll";
            }

            if (string.IsNullOrEmpty(diretorioOdbc))
            {
                MessageBox.Show(@"ATENÇÃO!!!" + Environment.NewLine + @"Os drivers necessários para instalação dos drivers de conexão não estão na pasta correta, verifique com o suporte técnico."
                    , @"Pelrivio Sistemas - Atenção", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }

            diretorioOdbc = AjustaPath(diretorioOdbc);
            // Instala o ODBC
            InstalarArquivoMSI(diretorioOdbc + odbcMySQL);

            var retorno = OdbcInstalado();

            if (retorno) AtualizaPoolingOdbc(diretorioOdbc);

            return retorno;
        }

        /// <summary>
        /// Two-pass installer, skipped when ODBC 8 is already listed. The first pass locates and
        /// runs vc_redistx86.exe. On success, vcRuntime switches the loop to a second pass that
        /// locates and installs the MSI. If the runtime install fails, the loop ends, and the
        /// runtime installer is started again before a registry check. The result is whether ODBC 8
        /// is listed at the end, and pooling settings are then imported from the last folder found.
        /// </summary>
        public static bool InstalarDriverODBC(string pathArquivos_)
        {
            var retorno = false;
            var odbcMySQL = @"MySQL_odbc8_27_win32.msi";
            var vcRuntimeOdbcx86 = @"vc_redistx86.exe";
            var vcRuntimeOdbc = string.Empty;

            if (!OdbcInstalado())
            {
                var vcRuntime = false;
                var odbcExecutado = false;

                while (true)
                {
                    pathArquivos_ = AjustaPath(pathArquivos_);

                    if (vcRuntime)
                    {
                        if (File.Exists(pathArquivos_ + odbcMySQL))
                        {
                            vcRuntimeOdbc = pathArquivos_;
                        }
                        else if (File.Exists(pathArquivos_ + @"dll\" + odbcMySQL))
                        {
                            vcRuntimeOdbc = pathArquivos_ + @"dll";
                        }
                    }
                    else
                    {
                        if (File.Exists(pathArquivos_ + vcRuntimeOdbcx86))
                        {
                            vcRuntimeOdbc = pathArquivos_;
                        }
                        else if (File.Exists(pathArquivos_ + @"dll\" + vcRuntimeOdbcx86))
                        {
                            vcRuntimeOdbc = pathArquivos_ + @"dll";
                        }
                    }

                    // If no installer is found in either folder for the current pass, the method
                    // ends with false.
                    if (string.IsNullOrEmpty(vcRuntimeOdbc))
                        return false;

                    vcRuntimeOdbc = AjustaPath(vcRuntimeOdbc);

                    if (vcRuntime)
                    {
                        // Instala o ODBC
                        if (OdbcInstalado())
                            return true;
                        // Installs from the folder where the MSI was found, and the break then
                        // skips the fallback below.
                        InstalarArquivoMSI(vcRuntimeOdbc + odbcMySQL);
                        odbcExecutado = true;
                        break;
                    }

                    // Instala o VC_Runtime
                    retorno = VCRuntimex86(vcRuntimeOdbc + vcRuntimeOdbcx86);

                    // Success flips the loop to the ODBC pass on the next iteration.
                    if (retorno)
                    {
                        vcRuntime = true;
                        continue;
                    }

                    break;
                }

                // Reached only when the first pass did not get the runtime registered.
                if (!odbcExecutado)
                {
                    Process.Start(vcRuntimeOdbc + vcRuntimeOdbcx86);

                    var appVcRuntimex86 = @"C++ 2015-2022 REDISTRIBUTABLE (X86)";

                    retorno = VerificaAppInstalado(appVcRuntimex86);

                    if (!retorno)
                        return retorno;
                }
            }

            retorno = OdbcInstalado();

            if (retorno)
                AtualizaPoolingOdbc(vcRuntimeOdbc);

            return retorno;
        }

        #endregion Funções para instalar as dependências
    }
}
