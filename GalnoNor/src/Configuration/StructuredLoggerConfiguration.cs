using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace GalnoNor.Configuration
{
    /// <summary>
    /// Resolves names, paths and limits for the logger. EvneNex is reached through
    /// reflection, so there is no compile-time reference to it, and each lookup falls back to a
    /// fixed default on failure.
    /// </summary>
    public static class StructuredLoggerConfiguration
    {
        public static string LogBasePath { get; set; } 

        /// <summary>
        /// Endereço do servidor Seq (variável de ambiente GALNONOR_SEQ_URL, ex.: http://127.0.0.1:5341).
        /// Vazio: os logs não são enviados ao Seq.
        /// </summary>
        public static string SeqServerUrl { get; set; } = Environment.GetEnvironmentVariable("GALNONOR_SEQ_URL");

        public static string GetCnpj()
        {
            if(!string.IsNullOrEmpty(GalnoNor.Services.StructuredLogger.Cnpj)) {
                return GalnoNor.Services.StructuredLogger.Cnpj;
            }
            
            try
            {
                // Tenta usar a lógica da EvneNex se disponível
                var empresaType = Type.GetType("EvneNex.Model.Empresa, EvneNex");
                if (empresaType != null)
                {
                    var matrizMethod = empresaType.GetMethod("Matriz", BindingFlags.Public | BindingFlags.Static);

                    if (matrizMethod != null)
                    {
                        var empresa = matrizMethod.Invoke(null, null);
                        if (empresa != null)
                        {
                            var cnpjProperty = empresa.GetType().GetProperty("CNPJ", BindingFlags.Public | BindingFlags.Instance);
                            if (cnpjProperty != null)
                            {
                                var cnpj = cnpjProperty.GetValue(empresa)?.ToString();
                                // Once the CNPJ property is found, its value is returned as is,
                                // null included. The fallback applies only when a lookup step is
                                // missing or throws.
                                return cnpj;
                            }
                        }
                    }
                }
            }
            catch
            {
                // Segue sem CNPJ
            }

            // Sem CNPJ disponível
            return null;
        }

        /// <summary>
        /// Obtém o caminho base para logs usando a lógica da clsGeralBM
        /// </summary>
        public static string GetLogBasePath()
        {
            // A non-empty LogBasePath overrides the lookup. Set it before the first log call,
            // because the path is read only once, at initialization.
            if(!string.IsNullOrEmpty(LogBasePath)) {
                return LogBasePath;
            }
            
            try
            {
                // Tenta usar a lógica da EvneNex se disponível
                var clsGeralBMType = Type.GetType("EvneNex.Model.clsGeralBM, EvneNex");
                if (clsGeralBMType != null)
                {
                    var retornaDiretorioMethod = clsGeralBMType.GetMethod("RetornaDiretorioBase", BindingFlags.Public | BindingFlags.Static);

                    if (retornaDiretorioMethod != null)
                    {
                        var result = retornaDiretorioMethod.Invoke(null, null);
                        // An empty result is treated like a missing method and falls through to
                        // the default path.
                        if (result != null && !string.IsNullOrEmpty(result.ToString()))
                        {
                            return result.ToString();
                        }
                    }
                }
            }
            catch
            {
                // Fallback para caminho padrão
            }

            // Fallback para caminho padrão
            return @"C:\VELRIVEL\CYDERO\";
        }

        /// <summary>
        /// Obtém o nome da aplicação automaticamente
        /// </summary>
        public static string GetApplicationName()
        {
            try
            {
                // Tenta obter o nome do assembly executável
                var entryAssembly = Assembly.GetEntryAssembly();
                if (entryAssembly != null)
                {
                    // The entry assembly can be null when hosted from unmanaged code; then the
                    // process name is used instead.
                    return entryAssembly.GetName().Name;
                }
            }
            catch (Exception)
            {
            }

            try
            {
                // Fallback: nome do processo
                return Process.GetCurrentProcess().ProcessName.Replace(".exe", "").Replace(".vshost", "");
            }
            catch
            {
                return "UnknownApp";
            }
        }

        /// <summary>
        /// Obtém a versão da aplicação
        /// </summary>
        public static string GetApplicationVersion()
        {
            try
            {
                var entryAssembly = Assembly.GetEntryAssembly();
                if (entryAssembly != null)
                {
                    var version = entryAssembly.GetName().Version;
                    return version.ToString();
                }
            }
            catch (Exception)
            {
            }

            try
            {
                // Fallback: tenta obter da versão do arquivo
                var process = Process.GetCurrentProcess();
                // Reading MainModule can throw for some processes, and any failure yields
                // "UnknownVersion".
                var fileVersionInfo = FileVersionInfo.GetVersionInfo(process.MainModule?.FileName);
                return fileVersionInfo.FileVersion;
            }
            catch
            {
                return "UnknownVersion";
            }
        }

        /// <summary>
        /// Obtém o caminho completo para os logs da aplicação
        /// </summary>
        public static string GetLogPath(string applicationName, DateTime logDate)
        {
            var basePath = GetLogBasePath();
            // One folder per day, named yyyy-MM-dd, under <base>\Logs\structured.
            var logPath = Path.Combine(basePath, "Logs", "structured", logDate.ToString("yyyy-MM-dd"));
            
            // Garantir que o diretório existe
            Directory.CreateDirectory(logPath);
            return logPath;
        }

        /// <summary>
        /// Obtém o nome do arquivo de log
        /// </summary>
        public static string GetLogFileName(string applicationName)
        {
            // The file sink inserts the roll date before the extension, plus a sequence number
            // once the size limit is reached. So this is the base name, not the exact file on
            // disk.
            return $"{applicationName}-structured.jsonl";
        }
        
        /// <summary>
        /// Limite de arquivos retidos (90 por padrão)
        /// </summary>
        public static int RetainedFileCountLimit { get; set; } = 90;

        /// <summary>
        /// Tamanho máximo do arquivo em bytes (100MB por padrão)
        /// </summary>
        public static long FileSizeLimitBytes { get; set; } = 100 * 1024 * 1024;
    }
}
