using System;
using System.Linq;
using EvneNex.DB;
using EvneNex.Model;
using System.Data;
using System.Reflection;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using System.IO.Compression;
using System.Threading.Tasks;
using System.Net.NetworkInformation;
using Microsoft.Win32;
using System.Net;

namespace LinearMonitorCommons
{
    /// <summary>
    /// Funções para auxilio do LinearMonitor.
    /// </summary>
    public static class Helper
    {
        public const int NumeroErroParametroDesconfigurado = -987654321;
        public const int PidExistente = -159951357;
        public static DateTime DataHoraStart;
        public static bool AtualizandoSistema = false;

        /// <summary>
        /// Verifica se o .NET Framework em execução é 4.5 ou superior
        /// </summary>
        /// <returns></returns>
        public static bool IsNet45OrNewer()
        {
            // Class "ReflectionContext" exists from .NET 4.5 onwards.
            return Type.GetType("System.Reflection.ReflectionContext", false) != null;
        }

        /// <summary>
        /// Função para identificar se está sendo executado em uma maquina servidor ou não 
        /// </summary>
        /// <returns>TRUE para maquina servidor</returns>
        public static bool MaquinaServidor()
        {
            // A cloud install always counts as a server, without querying the database.
            if (EvneNex.Repositorio.Ini.LinearCloud)
            {
                return true;
            }

            try
            {
                // The host name and the compile OS come from MySQL server variables, and both are
                // lowercased.
                string servidorNome = "",
                      servidorOS = "",
                      SQLServidor = "select @@hostname as servidor_nome, @@version_compile_os servidor_os;";
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor = DBHelper.RecuperaReader(SQLServidor, conexao, -1, CommandBehavior.Default))
                {
                    // With no row, both values stay empty, so only the update-machine check can
                    // return true.
                    if (leitor.Read())
                    {
                        servidorNome = leitor.GetString(leitor.GetOrdinal("servidor_nome")).ToLower();
                        servidorOS = leitor.GetString(leitor.GetOrdinal("servidor_os")).ToLower();
                    }
                }
                // Counts as a server when the database host name matches this machine
                // (case-insensitive) and the database was built for Windows. Otherwise the
                // update-machine check decides.
                if (servidorNome.ToUpper().Equals(NomeMaquina().ToUpper()) && servidorOS.IndexOf("win") > -1)
                {
                    return true;
                }
                else if (ServidorAtualizacao())
                {
                    return true;
                }
            }
            catch (Exception)
            {
                throw;
            }
            return false;
        }

        /// <summary>
        /// Função para obter o Nome da maquina atual
        /// </summary>
        /// <returns>Nome da maquina Atual</returns>
        public static string NomeMaquina()
        {
            try
            {
                return Environment.MachineName.ToLower();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Função para identificar se a maquina atual é maquina de atualização ou não
        /// </summary>
        /// <returns>TRUE para a maquina de atualização</returns>
        private static bool ServidorAtualizacao()
        {
            try
            {
                string nomeMaquina = Helper.NomeMaquina();
                string nomeMaquinaAtu = Helper.NomeServidorAtualizacao();
                // Compares each local IP and the machine name with the configured update host. The
                // name test sits inside the loop, so a host with no addresses never matches.
                var ipsMaquina = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
                foreach (var ip in ipsMaquina)
                {
                    if (ip.ToString() == nomeMaquinaAtu || nomeMaquina == nomeMaquinaAtu)
                    {
                        return true;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return false;
        }

        public static string NomeServidorAtualizacao()
        {
            string caminhoServidor = "";
            try
            {
                // Reads a single value across all companies, the one with the lowest empresa, so
                // the whole machine uses one update host.
                string sql = @"select pr_valor from parametro where pr_chave = 'ATU_CAMINHO_SERVIDOR' 
                            order by empresa limit 1 ;";

                using (IDbConnection conexao = DB.DBHelper.ConexaoBD(DB.DBHelper.BancoConexao.velrivel))
                using (IDataReader leitor = EvneNex.DB.DBHelper.RecuperaReader(sql, conexao, -1, CommandBehavior.Default))
                {
                    if (leitor.Read())
                    {
                        caminhoServidor = leitor.GetString(leitor.GetOrdinal("pr_valor")).ToLower();
                    }
                }

                if (!String.IsNullOrEmpty(caminhoServidor))
                {
                    return caminhoServidor.Split('/')[2];
                }
            }
            catch
            {
                throw;
            }
            // Returns an empty string when the parameter is missing or blank.
            return "";
        }

        public static bool FinalizarProcesso(string processPath)
        {
            try
            {
                // Finds processes by file name without extension, then keeps only those whose full
                // path matches (case-insensitive). A same-named executable in another folder keeps
                // running.
                System.Diagnostics.Process[] Processes = System.Diagnostics.Process.GetProcessesByName(System.IO.Path.GetFileNameWithoutExtension(processPath));
                foreach (System.Diagnostics.Process p in Processes)
                {
                    // Reading MainModule can throw, for example on access denied. The exception is
                    // rethrown, which stops the loop, so later matches are not killed.
                    if (p.MainModule.FileName.ToLower() == processPath.ToLower())
                        p.Kill();
                }

                // Returns true even when no process matched.
                return true;

            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool RegistrarDLL()
        {
            string caminhoDll = "";
            string argumentos = "";

            try
            {
                // Only processor code 4 triggers registration. Any other value does nothing and
                // the method still returns true, including 0, which is what a missing parameter
                // yields.
                int processadoraVan = RecuperarParametro<int>("CTRL_CARTOES_PROCESSADORAVAN");
                if (processadoraVan == 4)
                {
                    // BaseDirectory ends with a separator, so the file name is appended directly.
                    caminhoDll = string.Format("{0}ConciliadorLinearWeb.dll", System.AppDomain.CurrentDomain.BaseDirectory);
                    if (!System.IO.File.Exists(caminhoDll))
                    {
                        throw new Exception(string.Format("Dll não Localizada: {0}", caminhoDll));
                    }

                    System.Diagnostics.Process proc = new System.Diagnostics.Process();
                    argumentos = string.Format("/s \"{0}\"", caminhoDll);

                    // regsvr32 /s registers silently. "runas" with UseShellExecute requests
                    // elevation, and WaitForExit keeps the RegAsm step from starting before this
                    // one ends.
                    proc.StartInfo.FileName = "regsvr32.exe";
                    proc.StartInfo.Arguments = argumentos;
                    proc.StartInfo.Verb = "runas";
                    proc.StartInfo.UseShellExecute = true;
                    proc.StartInfo.CreateNoWindow = true;
                    proc.StartInfo.RedirectStandardOutput = false;
                    proc.Start();
                    proc.WaitForExit();
                    proc.Close();

                    caminhoDll = string.Format("{0}LinearConciliaServices.dll", System.AppDomain.CurrentDomain.BaseDirectory);
                    if (!System.IO.File.Exists(caminhoDll))
                    {
                        throw new Exception(string.Format("Dll não Localizada: {0}", caminhoDll));
                    }

                    // RegAsm is taken from the .NET 4 folder under Framework, not Framework64.
                    // /codebase records the DLL's path in the registry.
                    string caminhoRegAsm = Environment.GetEnvironmentVariable("SystemRoot") + @"\Microsoft.NET\Framework\v4.0.30319\RegAsm.exe";
                    argumentos = "\"" + caminhoDll + "\" /codebase";

                    System.Diagnostics.Process proc1 = new System.Diagnostics.Process
                    {
                        StartInfo =
                        {
                            FileName = caminhoRegAsm,
                            Arguments = argumentos,
                            Verb = "runas",
                            UseShellExecute = true,
                            CreateNoWindow = true,
                            RedirectStandardOutput = false
                        }
                    };

                    proc1.Start();
                    proc1.WaitForExit();
                    proc1.Close();
                }
            }
            catch (Exception e)
            {
                // Every failure here is only logged, a missing DLL included. The method returns
                // true either way.
                TrataErro.Excecao(e);
            }
            return true;
        }

        public static bool ProcessoEmExecucao(string processPath)
        {
            try
            {
                // Matches by name only, unlike FinalizarProcesso, so a same-named process from any
                // folder counts as running.
                System.Diagnostics.Process[] Processes = System.Diagnostics.Process.GetProcessesByName
                                                         (System.IO.Path.GetFileNameWithoutExtension(processPath));

                return Processes.Length != 0;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Busca um parametro no velrivel
        /// </summary>
        /// <typeparam name="T">Tipo de retorno</typeparam>
        /// <param name="chave">Chave do parametro</param> 
        /// <param name="controle">True para desconsiderar os parametros de controle</param>
        /// <returns>Resultado do parametro</returns>
        public static T RecuperarParametro<T>(String chave, bool controle)
        {
            // controle true adds the "controle = 0" filter, which leaves control parameters out.
            return RecuperarParametro<T>(chave, null, controle);
        }
        /// <summary>
        /// Busca um parametro no velrivel
        /// </summary>
        /// <typeparam name="T">Tipo de retorno</typeparam>
        /// <param name="chave">Chave do parametro</param> 
        /// <param name="codigoEmpresa">Código da campanha na qual o parametro está.</param>
        /// <returns>Resultado do parametro</returns>
        public static T RecuperarParametro<T>(String chave, long? codigoEmpresa)
        {
            return RecuperarParametro<T>(chave, codigoEmpresa, true);
        }
        /// <summary>
        /// Busca um parametro no velrivel considerando os parametros de controle
        /// </summary>
        /// <typeparam name="T">Tipo de retorno</typeparam>
        /// <param name="chave">Chave do parametro</param>
        /// <returns>Resultado do parametro</returns>
        public static T RecuperarParametro<T>(String chave, long? codigoEmpresa, bool controle)
        {
            // Without codigoEmpresa, no ordering is applied. When several companies define the
            // key, whichever row the server returns first wins.
            string valor = "";

            try
            {
                using (IDbConnection conexao = DB.DBHelper.ConexaoBD(DB.DBHelper.BancoConexao.velrivel))
                {
                    // The key is escaped for a single-quoted literal. codigoEmpresa is a long, so
                    // it goes in unquoted.
                    string sql = "select pr_valor from parametro where pr_chave = '" + EscaparValorSql(chave) + "'";

                    if (controle)
                        sql += " and controle = 0 ";

                    if (codigoEmpresa != null)
                        sql += string.Format(" and empresa = {0}", codigoEmpresa);

                    using (IDataReader leitor_ = DBHelper.RecuperaReader(sql, conexao, -1, CommandBehavior.Default))
                    {
                        if (leitor_.Read())
                        {
                            valor = leitor_.GetString(leitor_.GetOrdinal("pr_valor"));
                        }
                        else
                        {
                            // A missing row becomes "0" for non-string T, so numeric types get
                            // zero and string T gets "". A row with an empty value is kept as is,
                            // and converting it to a number throws FormatException.
                            if (String.IsNullOrWhiteSpace(valor) && (typeof(T).Name != "String"))
                                valor = "0";
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Logs with the method name, then rethrows.
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod(), null);
                throw;
            }

            // Convert.ChangeType uses the current culture, so stored decimals must use its
            // separator, for example "1,5" versus "1.5".
            return (T)Convert.ChangeType(valor, typeof(T));
        }

        public static T RecuperarParametro<T>(String chave)
        {
            return RecuperarParametro<T>(chave, null, true);
        }
        /// <summary>
        /// Busca um parametro no velrivel considerando os parametros de controle
        /// </summary>
        /// <typeparam name="T">Tipo de retorno</typeparam>
        /// <param name="chave">Chave do parametro</param>
        /// <returns>Resultado do parametro</returns>
        public static T RecuperarParametro<T>(String chave, long? codigoEmpresa, bool controle, IDbConnection connection)
        {
            string valor = "";

            try
            {
                // Runs on the caller's connection, which this method leaves open and does not
                // dispose.
                string sql = "select pr_valor from parametro where pr_chave = '" + EscaparValorSql(chave) + "'";

                if (controle)
                    sql += " and controle = 0 ";

                if (codigoEmpresa != null)
                    sql += string.Format(" and empresa = {0}", codigoEmpresa);

                var dbHelper = new EvneNex.DB.DBHelper();
                using (DataTable dt = dbHelper.RecuperaDataTable(sql, connection))
                {
                    // When no row exists, Rows[0] throws. Unlike the other overload, an empty or
                    // null value is also turned into "0" for non-string T.
                    if (String.IsNullOrWhiteSpace(dt.Rows[0]["pr_valor"].ToString())
                        && (typeof(T).Name != "String"))
                    {
                        valor = "0";
                    }
                    else
                    {
                        valor = dt.Rows[0]["pr_valor"].ToString();
                    }

                    dt.Dispose();
                }
            }
            catch
            {
                throw;
            }

            return (T)Convert.ChangeType(valor, typeof(T));
        }

        /// <summary>
        /// Escapa um valor texto para uso entre aspas simples no SQL
        /// </summary>
        /// <param name="valor">Valor a ser escapado</param>
        /// <returns>Valor escapado</returns>
        private static string EscaparValorSql(string valor)
        {
            if (valor == null)
                return valor;

            // MySQL treats a backslash inside quotes as an escape by default, so backslashes are
            // doubled as well as quotes. For example, O'Neil\ becomes O''Neil\\. Null is returned
            // unchanged.
            return valor.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Localiza recupera o hash do arquivo
        /// </summary>
        /// <returns>string hash</returns>
        public static string RecuperaHashSHA256String(string texto)
        {
            // Hashes the UTF-8 bytes of the text, with no BOM.
            using (MemoryStream mStream = new MemoryStream(Encoding.UTF8.GetBytes(texto)))
            {
                return Helper.RecuperaHashSHA256(mStream);
            }
        }

        /// <summary>
        /// Localiza recupera o hash do arquivo
        /// </summary>
        /// <returns>string hash</returns>
        public static string RecuperaHashSHA256Arquivo(string diretorioArquivo)
        {
            try
            {
                using (FileStream fileStream = File.OpenRead(diretorioArquivo))
                {
                    return Helper.RecuperaHashSHA256(fileStream);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static string RecuperaHashSHA256(Stream inputStream)
        {
            using (SHA256 sha256 = SHA256.Create())
            {
                // BitConverter yields "AB-CD-..". Dashes are removed and the result lowercased,
                // giving 64 hex characters that compare as plain strings.
                return BitConverter.ToString(sha256.ComputeHash(inputStream)).Replace("-", string.Empty).ToLower();
            }
        }

        /// <summary>
        /// Deleta um arquivo
        /// </summary>
        /// <param name="caminhoArquivo">deleta um arquivo</param>
        public static async Task DeleteFileAsync(string caminhoArquivo)
        {
            // Runs on the thread pool. Exceptions from the delete surface when the task is
            // awaited.
            await Task.Run(() =>
            {
                DeleteFile(caminhoArquivo);
            });
        }

        /// <summary>
        /// Deleta um arquivo
        /// </summary>
        /// <param name="caminhoArquivo">deleta um arquivo</param>
        public static void DeleteFile(string caminhoArquivo)
        {
            // A null, empty or nonexistent path is a no-op. A locked file still makes File.Delete
            // throw.
            if (String.IsNullOrEmpty(caminhoArquivo))
                return;

            if (File.Exists(caminhoArquivo))
            {
                File.Delete(caminhoArquivo);
            }
        }

        public static bool ConectadoInternet()
        {
            try
            {
                Ping myPing = new Ping();
                String host = "google.com";
                byte[] buffer = new byte[32];
                int timeout = 1000;
                PingOptions pingOptions = new PingOptions();
                // Sends one ICMP echo with a 32-byte payload and a 1-second timeout. Networks that
                // block ICMP report false, and any exception such as a DNS failure also returns
                // false.
                PingReply reply = myPing.Send(host, timeout, buffer, pingOptions);
                return reply.Status == IPStatus.Success;
            }
            catch (Exception)
            {
                return false;
            }

        }

        /// <summary>
        /// Copia o conteúdo do arquivo compactado para a pasta de destino
        /// </summary>
        /// <param name="filePath">Local do arquivo compactado</param>
        public static bool ExtrairArquivo(string filePath)
        {
            // Always extracts into the application folder, overwriting existing files.
            string outputFolder = AppDomain.CurrentDomain.BaseDirectory;

            try
            {
                using (ZipArchive archive = ZipFile.OpenRead(filePath))
                {
                    foreach (ZipArchiveEntry entry in archive.Entries)
                    {
                        string entryFileName = entry.FullName;
                        // Each entry's path is checked before writing. An entry resolving outside
                        // the folder throws IOException and stops extraction, and entries already
                        // written stay.
                        string destino = CaminhoDentroDaPasta(outputFolder, entryFileName);

                        //É uma pasta (naõ possui nome)
                        if (entryFileName.EndsWith("/") && String.IsNullOrEmpty(entry.Name))
                        {
                            //Exclui pasta para futura substituição
                            if (Directory.Exists(destino))
                                Helper.ExcluirPasta(destino);

                            //Cria o diretório
                            Directory.CreateDirectory(destino);
                            continue;
                        }

                        // ExtractToFile does not create folders, so a file's folder entry must
                        // come before it in the archive. A folder entry deletes the existing
                        // folder, so listing it after its files would wipe them.
                        entry.ExtractToFile(destino, true);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return true;
        }

        /// <summary>
        /// Monta o caminho completo de uma entrada, garantindo que fique dentro da pasta informada
        /// </summary>
        /// <param name="pasta">Pasta de destino</param>
        /// <param name="nomeEntrada">Nome da entrada do arquivo compactado</param>
        /// <returns>Caminho completo da entrada</returns>
        private static string CaminhoDentroDaPasta(string pasta, string nomeEntrada)
        {
            // The trailing separator keeps a sibling such as C:\app2 from passing the prefix test
            // for C:\app.
            string basePath = Path.GetFullPath(pasta);
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
                basePath += Path.DirectorySeparatorChar;

            // GetFullPath collapses "..". For example, "..\x.dll" under C:\app\ becomes C:\x.dll
            // and is rejected. A rooted entry name replaces the base in Path.Combine and fails the
            // same test.
            string destino = Path.GetFullPath(Path.Combine(basePath, nomeEntrada));
            // Case-insensitive, matching Windows path rules.
            if (!destino.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
                throw new IOException(string.Format("Entrada fora da pasta de destino: {0}", nomeEntrada));

            return destino;
        }
        /// <summary>
        /// Localiza o diretorio raiz da aplicação
        /// </summary>
        /// <returns>diretorio raiz da aplicação</returns>
        public static String RecuperaDiretorioRaizApp()
        {
            try
            {
                return AppDomain.CurrentDomain.BaseDirectory;
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Formata data 
        /// </summary>
        /// <param name="date">Data</param>
        /// <param name="formato">Formato</param>
        /// <returns></returns>
        public static String FormataData(DateTime date, int formato)
        {
            string data = "";

            try
            {
                // Any code outside DataFormato returns an empty string.
                switch (formato)
                {
                    case DataFormato.MysqlData:
                        data = String.Format("{0:yyyy-MM-dd}",
                                        date);
                        break;

                    case DataFormato.MysqlDataHora:
                        data = String.Format("{0:yyyy-MM-dd HH:mm:ss}", date);
                        break;
                    case DataFormato.Hora:
                        data = String.Format("{0:HH:mm:ss}", date);
                        break;
                }
            }
            catch (Exception)
            {
                throw;
            }

            return data;
        }
        /// <summary>
        /// Formata data 
        /// </summary>
        /// <param name="formato">Formato</param>
        /// <returns></returns>
        /// <summary>
        /// Formatos de data nomeados usados pelos processamentos do monitor.
        /// </summary>
        public enum FormatoData { Usa, FormataUS, DataHora, DataHoraSql, DataHoraMilessegundosSql, HoraSql }
        public enum TipoData { DATA_AMERICANA, DATA_HORA_MYSQL }
        public enum TipoUsoData { DATA, DATA_HORA }
        public enum FormatType { DateTime }

        /// <summary>
        /// Data e hora do servidor de banco no formato do MySQL.
        /// </summary>
        public static String FormataData(FormatType formato) => FormataData(DataSistema(), DataFormato.MysqlDataHora);

        /// <summary>
        /// Data no formato do MySQL (yyyy-MM-dd).
        /// </summary>
        public static String FormataData(DateTime date) => FormataData(date, DataFormato.MysqlData);

        public static String FormataData(DateTime date, FormatoData formato)
        {
            switch (formato)
            {
                case FormatoData.DataHora:
                case FormatoData.DataHoraSql:
                    return FormataData(date, DataFormato.MysqlDataHora);
                case FormatoData.DataHoraMilessegundosSql:
                    return String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}", date);
                case FormatoData.HoraSql:
                    return FormataData(date, DataFormato.Hora);
                default:
                    return FormataData(date, DataFormato.MysqlData);
            }
        }

        public static String FormataData(DateTime date, TipoData formato)
            => FormataData(date, formato == TipoData.DATA_HORA_MYSQL ? DataFormato.MysqlDataHora : DataFormato.MysqlData);

        public static String FormataData(DateTime date, TipoUsoData formato)
            => formato == TipoUsoData.DATA_HORA ? String.Format("{0:dd/MM/yyyy HH:mm:ss}", date) : FormataData(date, DataFormato.MysqlData);

        public static String FormataData(int formato)
        {
            // Uses the database clock, so it needs a working connection.
            return FormataData(Helper.DataSistema(), formato);
        }

        public static DateTime DataSistema()
        {
            // The local clock is used only when the query returns no row. A connection failure
            // throws instead.
            DateTime data = DateTime.Now;
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor_ = DBHelper.RecuperaReader("select now() as data_atual ", conexao, -1, CommandBehavior.Default))
                {
                    if (leitor_.Read())
                    {
                        data = leitor_.GetDateTime(leitor_.GetOrdinal("data_atual"));
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return data;
        }

        /// <summary>
        /// Exclui uma pasta.
        /// </summary>
        /// <param name="diretorio">Diretório da pasta a exclusão.</param>
        public static void ExcluirPasta(string diretorio)
        {
            try
            {
                if (!Directory.Exists(diretorio))
                    return;

                // Children go first because Directory.Delete without recursion requires an empty
                // folder. A missing folder is a no-op, and read-only files make File.Delete throw.
                foreach (string folder in Directory.GetDirectories(diretorio))
                    ExcluirPasta(folder);

                foreach (string file in Directory.GetFiles(diretorio))
                    File.Delete(file);

                Directory.Delete(diretorio);
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Recupera descrição de uma tabela e um campo
        /// </summary>
        /// <param name="tabela">Tabela a ser buscado a descrição</param>
        /// <param name="campo">Campo a ser buscado a descrição</param>
        /// <returns>Descrição de uma tabela e um campo</returns>
        public static String RecuperaDescricao(String tabela, String campo)
        {
            try
            {
                // campo and tabela are placed into the query as column and table names. Returns
                // the first row's value, or "" when the table has no rows.
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor_ = DBHelper.RecuperaReader("select " + campo + " as descricaocampo from " + tabela, conexao, -1, CommandBehavior.Default))
                {
                    if (leitor_.Read())
                    {
                        return DBHelper.RecuperaCampoReader(leitor_, "descricaocampo");
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return "";
        }
        /// <summary>
        /// Verifica se o parametro do banco velrivel existe
        /// </summary>
        /// <param name="nomeParametro">Nome do parametro</param>
        public static Boolean ParametroExiste(String nomeParametro)
        {
            try
            {
                // Matches the key in any company and ignores the controle flag.
                string SQL = String.Format("select pr_chave from parametro where pr_chave = '{0}'", EscaparValorSql(nomeParametro));

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor_ = DBHelper.RecuperaReader(SQL, conexao, -1, CommandBehavior.Default))
                {
                    //Retorno indica se têm ou não o parametro
                    return leitor_.Read();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Verifica se o usuario existe em algum dos controles de usuarios(Seguranca , help_gman e velrivel)
        /// </summary>
        /// <param name="nomeUsuario">Nome do usuario</param>
        public static Boolean UsuarioExisteBanco(String nomeUsuario, String host)
        {
            return EvneNex.Repositorio.LinearSeguranca.Helper.ExisteUsuario(nomeUsuario, host);
        }

        /// <summary>
        /// Define o horário de uma data
        /// </summary>
        /// <param name="date">Data a ser editada</param>
        /// <param name="hour">Horário a ser editada</param>
        /// <param name="minute">Minuto a ser editado</param>
        /// <param name="second">Segundo a ser editado</param>
        /// <returns>DataHora editada</returns>
        public static DateTime SetTime(this DateTime date, int hour, int minute, int second)
        {
            // The result has DateTimeKind.Unspecified and no milliseconds. Out-of-range hour,
            // minute or second throws ArgumentOutOfRangeException.
            return new DateTime(date.Year, date.Month, date.Day, hour, minute, second);
        }

        /// <summary>
        /// Retorna a versão do mySQL
        /// </summary>
        /// <returns>Retorna a versão do MySQL</returns>
        public static String RecuperaVersaoMySQL()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor = DBHelper.RecuperaReader("select @@version",
                                                           conexao, -1, CommandBehavior.Default))
                {
                    if (leitor.Read())
                    {
                        // Drops the suffix after the first '-', so "5.7.33-log" becomes "5.7.33".
                        // No row returns "0", and any exception returns "1.0".
                        if (leitor.GetString(0).Contains('-'))
                            return leitor.GetString(0).Substring(0, leitor.GetString(0).IndexOf('-'));
                        else
                            return leitor.GetString(0);
                    }
                    else
                        return "0";
                }
            }
            catch (Exception)
            {
                return "1.0";
            }
        }
        /// <summary>
        /// Retorna a versão do LinearMonitor
        /// </summary>
        /// <returns>Retorna a versão do LinearMonitor</returns>
        public static String RecuperaVersaoLinearMonitor()
        {
            return Helper.RecuperaDescricao("help_gman", "version");
        }
        /// <summary>
        /// Retorna a versão do EvneNex
        /// </summary>
        /// <returns>Retorna a versão do EvneNex</returns>
        public static Version RecuperaVersaoWSLinear()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader leitor = DBHelper.RecuperaReader("SELECT versao_wslinearservice FROM versao",

                                                             conexao, -1, CommandBehavior.Default))
                {
                    if (leitor.Read())
                    {
                        String[] versaoString = leitor.GetString(0).Split('.');
                        return new Version
                        (
                            Convert.ToInt32(versaoString[0]),
                            Convert.ToInt32(versaoString[1]),
                            Convert.ToInt32(versaoString[2]),
                            Convert.ToInt32(versaoString[3])
                        );
                    }
                    else
                        return null;
                }
            }
            catch (Exception)
            {
                return new Version(1, 0);
            }
        }
        /// <summary>
        /// Retorna a versão do DorvaTro
        /// </summary>
        /// <returns>Retorna a versão do DorvaTro</returns>
        public static String RecuperaVersaoDorvaTro()
        {
            return Helper.RecuperaDescricao("versao", "versao_completa");
        }
        /// <summary>
        /// Verifica se está ocorrendo algum backup
        /// </summary>
        /// <returns>TRUE se houver backup ocorrendo</returns>
        public static bool BackupEmExecucao()
        {
            try
            {
                // Queries help_gman, not velrivel. Any control row with a non-empty backup value
                // counts as a running backup.
                string SQL_backup = @"select backup from control where backup <> ''";

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.help_gman))
                using (IDataReader leitor_ = DBHelper.RecuperaReader(SQL_backup,
                                                            conexao, -1, CommandBehavior.Default))
                {
                    return leitor_.Read();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static void CriarVelriVelIni(string provider, string nomebanco, string porta)
        {
        }

        public static void EscreverLogScanntech(string log_, string tipoLog_)
        {
        }
    }
}
