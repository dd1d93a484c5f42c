/*
 * Provides a static entry point that lazily builds one Serilog logger. The logger writes JSON
 * lines through CustomJsonFormatter to a dated file and, when a server URL is set, to Seq.
 * LogEstruturado merges its alias parameters, pushes service, module, caller, correlation and
 * metadata values onto the log context, then writes one event. CriarLog maps the older call shape
 * onto it. EnsureInitialized builds the logger on first use, and Flush disposes it and clears the
 * flag so the next call builds a new one. Errors while logging are swallowed, so a logging call
 * does not throw to its caller.
 */
using GalnoNor.Configuration;
using GalnoNor.Models;
using Serilog;
using Serilog.Core;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Linq;
using System.Reflection;
using System.Threading;

namespace GalnoNor.Services
{
    public static class StructuredLogger
    {
        /// <summary>
        /// The module is written by name through ToString, so renaming a member changes the
        /// "modulo" value in the output.
        /// </summary>
        public enum Modulo : int
        {
            INTEGRACOES=0,
            financeiro=1,
            vendas=2,
            estoque=3,
            fiscal=4,
            pagamentos=5,
            undefined=6,
            Sistema=7,
            Outros=8,
            Controller=9
        }

        private static Serilog.Core.Logger _logger;
        private static readonly object _lockObject = new object();
        private static bool _initialized = false;
        /// <summary>
        /// The correlation id follows the current async flow: a value set here is seen by later
        /// awaits and by tasks started afterwards in that flow.
        /// </summary>
        private static readonly AsyncLocal<string> _currentCorrelationId = new AsyncLocal<string>();

        private static void EnsureInitialized()
        {
            // This check runs without the lock, then is repeated inside it, so concurrent first
            // calls build the logger only once.
            if (_initialized) return;

            lock (_lockObject)
            {
                if (_initialized) return;

                var appName = StructuredLoggerConfiguration.GetApplicationName();

                // Configura caminho de log diário
                var logDate = DateTime.Now;
                // The folder is named after the day of initialization and created by GetLogPath.
                // The daily roll only adds a date to the file name, so a process that keeps
                // running stays in the folder of the day it started.
                var logDirectory = StructuredLoggerConfiguration.GetLogPath(appName, logDate);
                var logFileName = StructuredLoggerConfiguration.GetLogFileName(appName);
                var logPath = Path.Combine(logDirectory, logFileName);

                // The Information minimum drops Debug calls. Cnpj is read only here, so SetCnpj
                // after the first log takes effect only once Flush forces a rebuild. With shared:
                // true, several processes can append to the same file.
                var configuracao = new LoggerConfiguration()
                    .MinimumLevel.Information()
                    .Enrich.WithProperty("application", appName)
                    .Enrich.FromLogContext()
                    .Enrich.WithThreadId()
                    .Enrich.WithMachineName()
                    .Enrich.WithProcessId()
                    .Enrich.WithProperty("cnpj", StructuredLoggerConfiguration.GetCnpj())
                    .WriteTo.File(
                        new CustomJsonFormatter(),
                        logPath,
                        shared: true,
                        flushToDiskInterval: TimeSpan.FromSeconds(1),
                        rollingInterval: RollingInterval.Day,
                        rollOnFileSizeLimit: true,
                        retainedFileCountLimit: StructuredLoggerConfiguration.RetainedFileCountLimit,
                        fileSizeLimitBytes: StructuredLoggerConfiguration.FileSizeLimitBytes
                    );
                // O servidor Seq vem da configuração (GALNONOR_SEQ_URL); sem ela, nada é enviado.
                if (!string.IsNullOrEmpty(StructuredLoggerConfiguration.SeqServerUrl))
                    configuracao = configuracao.WriteTo.Seq(
                        serverUrl: StructuredLoggerConfiguration.SeqServerUrl,
                        apiKey: null,
                        eventBodyLimitBytes: 256 * 1024,
                        queueSizeLimit: 100000
                    );
                _logger = configuracao.CreateLogger();

                _initialized = true;
            }
        }

        /// <summary>
        /// Affects only the current async flow and what it starts afterwards; passing null clears
        /// it there.
        /// </summary>
        public static void SetCorrelationId(string correlationId)
        {
            _currentCorrelationId.Value = correlationId;
        }

        public static string GetCorrelationId()
        {
            // A generated id is not stored, so two calls without SetCorrelationId return different
            // values.
            return _currentCorrelationId.Value ?? Guid.NewGuid().ToString();
        }

        public static void LogEstruturado(
            LogLevel nivel,
            Modulo modulo,
            string mensagem,
            int? cdEmpresa = null,
            string correlationId = null,
            [CallerMemberName] string metodo = "",
            [CallerFilePath] string nomeClasseArquivo = "",
            string apioperation = null,
            int? durationMs = null,
            Exception exception = null,
            object metadata = null
            ,
            [CallerLineNumber] int linha = 0,
            // Nomes com que os chamadores (ZenriVan, DorveTo, CydeRo) passam os mesmos campos
            string operation = null, string operacao = null, string tipoOperacao = null, string metodoHttp = null,
            string servico = null, string sistema = null, string classe = null,
            int? tempoRespostaMs = null, int? duracaoMs = null, int? tempoExecucaoMs = null,
            Exception ex = null, Exception excecao = null,
            object extraInfo = null, object contexto = null, object metadados = null, object parametros = null)
        {
            // Each alias group takes its first non-null value in the order listed: with durationMs
            // null and tempoRespostaMs 120, durationMs becomes 120. A non-null classe replaces the
            // caller's file path.
            apioperation = apioperation ?? operation ?? operacao;
            nomeClasseArquivo = classe ?? nomeClasseArquivo;
            durationMs = durationMs ?? tempoRespostaMs ?? duracaoMs ?? tempoExecucaoMs;
            exception = exception ?? ex ?? excecao;
            metadata = metadata ?? extraInfo ?? contexto ?? metadados ?? parametros;
            try
            {
                // Initialization runs before the empty check, so even a call with an empty message
                // creates the logger and the log folder.
                EnsureInitialized();

                if (string.IsNullOrEmpty(mensagem))
                    return;

                var service = GetApplicationName();
                var versao = GetApplicationVersion();
                // The order of precedence is the explicit argument, then the async-local value,
                // then a fresh GUID that is not stored.
                correlationId = correlationId ?? _currentCorrelationId.Value ?? Guid.NewGuid().ToString();
                var environment = GetEnvironment();
                
                var serilogLevel = MapLogLevel(nivel);

                // Contexto para propriedades indexáveis
                using (Serilog.Context.LogContext.PushProperty("service", service))
                using (Serilog.Context.LogContext.PushProperty("versao", versao))
                using (Serilog.Context.LogContext.PushProperty("modulo", modulo.ToString()))
                using (Serilog.Context.LogContext.PushProperty("metodo", metodo))
                using (Serilog.Context.LogContext.PushProperty("apioperation", apioperation))
                using (Serilog.Context.LogContext.PushProperty("classe", nomeClasseArquivo))
                using (Serilog.Context.LogContext.PushProperty("correlationId", correlationId))
                using (Serilog.Context.LogContext.PushProperty("linenumber", linha))
                using (Serilog.Context.LogContext.PushProperty("environment", environment))
                using (Serilog.Context.LogContext.PushProperty("loja", cdEmpresa))
                using (Serilog.Context.LogContext.PushProperty("tipoOperacao", metodoHttp ?? tipoOperacao))
                using (Serilog.Context.LogContext.PushProperty("servico", servico ?? sistema))
                using (Serilog.Context.LogContext.PushProperty("durationMs", durationMs))
                {
                    // Adiciona metadata se disponível
                    if (metadata != null)
                    {
                        // Each public property of the object is pushed as "metadata.<Name>", which
                        // the formatter moves into the nested metadata object.
                        var metadataProperties = metadata.GetType().GetProperties();
                        foreach (var prop in metadataProperties)
                        {
                            try
                            {
                                var value = prop.GetValue(metadata);
                                // A getter that throws only loses that one property; the remaining
                                // properties and the event are still written.
                                Serilog.Context.LogContext.PushProperty($"metadata.{prop.Name}", value);
                            }
                            catch (Exception)
                            {
                                // Ignora propriedades que não podem ser serializadas
                            }
                        }
                    }

                    // mensagem is used as a Serilog message template, so any braces in the text
                    // are read as placeholders.
                    _logger.Write(serilogLevel, exception, mensagem);
                }
            }
            catch (Exception)
            {
                // Falha silenciosa
            }
        }

        /// <summary>
        /// StructuredLoggerConfiguration.GetCnpj returns this value first, before trying its
        /// reflection lookup.
        /// </summary>
        public static string Cnpj { get; private set; }
        public static void SetCnpj(string cnpj) => Cnpj = cnpj;
        
        // Métodos de compatibilidade com código existente
        public static void CriarLog(string texto, string Classe = "", [CallerMemberName] string Metodo = "",
            bool Principal = false, bool TrataErro = false, bool Rejeicao = false, bool LogSG = false,
            GalnoNor.Models.TipoLog TipoLog = GalnoNor.Models.TipoLog.CydeRo,
            System.Exception exception = null,
            [CallerFilePath] string nomeClasseArquivo = "",
            [CallerLineNumber] int linha = 0)
        {
            // Only TrataErro or Rejeicao raise the level to Error; Principal and LogSG only go
            // into metadata.
            var logLevel = (TrataErro || Rejeicao) ? LogLevel.Error : LogLevel.Information;
            // Metodo is normally filled by CallerMemberName. When it is passed empty, the first 50
            // characters of the text are used, so an 80-character text yields its first 50.
            var operation = string.IsNullOrEmpty(Metodo) ? texto.Substring(0, Math.Min(50, texto.Length)) : Metodo;
            // Classe is recorded only as metadata.Classe; the "classe" property comes from the
            // caller's file path passed positionally below.
            var metadata = new
            {
                Classe = Classe,
                Rejeicao = Rejeicao,
                Principal = Principal,
                LogSG = LogSG,
                TipoLog = TipoLog.ToString()
            };
            
            // Legacy calls always log under Modulo.undefined with no store or duration; TipoLog
            // goes in the metadata.
            LogEstruturado(logLevel, StructuredLogger.Modulo.undefined, texto, null, null, operation ,nomeClasseArquivo,null,null,exception,metadata, linha);
        }
        
        private static string GetApplicationName()
        {
            return StructuredLoggerConfiguration.GetApplicationName();
        }
        
        private static string GetApplicationVersion()
        {
            return StructuredLoggerConfiguration.GetApplicationVersion();
        }
        
        private static string GetEnvironment()
        {
            // The check is case-sensitive, so a machine name containing "desenv" in lowercase is
            // reported as production.
            return System.Environment.MachineName.Contains("DESENV") ? "development" : "production";
        }
        
        private static Serilog.Events.LogEventLevel MapLogLevel(LogLevel level)
        {
            // Info has the same value as Information and therefore takes the Information branch.
            return level switch
            {
                LogLevel.Debug => Serilog.Events.LogEventLevel.Debug,
                LogLevel.Information => Serilog.Events.LogEventLevel.Information,
                LogLevel.Warning => Serilog.Events.LogEventLevel.Warning,
                LogLevel.Error => Serilog.Events.LogEventLevel.Error,
                LogLevel.Fatal => Serilog.Events.LogEventLevel.Fatal,
                _ => Serilog.Events.LogEventLevel.Information
            };
        }

        // Método para forçar flush (útil para testes)
        public static void Flush()
        {
            if (_logger != null)
            {
                // Dispose flushes and closes the sinks. Clearing the flag makes the next log call
                // rebuild the logger, choosing a new dated folder.
                _logger.Dispose();
                _initialized = false;
            }
        }
        
        // Método para obter o logger Serilog diretamente (para processamento assíncrono)
        public static Serilog.ILogger GetLogger()
        {
            // This returns the shared instance that Flush disposes, so a caller should fetch it
            // again after a Flush.
            EnsureInitialized();
            return _logger;
        }
    }
}
