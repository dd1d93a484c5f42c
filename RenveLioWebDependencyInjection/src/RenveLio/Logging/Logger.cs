using System;
using System.IO;

namespace RenveLio.Logging
{
    /// <summary>
    /// Logger de arquivo: grava em GalnoNorConfiguration.CaminhoArquivo, no arquivo GalnoNor{dd-MM-yyyy}.log.
    /// Sem IDatabaseLogger, gravarBanco não tem destino além do arquivo.
    /// </summary>
    public class Logger : IGalnoNor
    {
        private readonly GalnoNorConfiguration _configuracao;

        public Logger(GalnoNorConfiguration configuracao)
        {
            _configuracao = configuracao;
        }

        public void LogError(Exception exception, string mensagem, string id = "", bool gravarBanco = false)
        {
            ArquivoLog.Gravar(_configuracao?.CaminhoArquivo, "GalnoNor", LogLevel.Error, mensagem, exception, id);
        }

        public void LogWarning(string mensagem)
        {
            ArquivoLog.Gravar(_configuracao?.CaminhoArquivo, "GalnoNor", LogLevel.Warning, mensagem);
        }
    }

    /// <summary>
    /// Logger estático por destino: grava no arquivo {T sem "DatabaseLogger"}{dd-MM-yyyy}.log da pasta
    /// CAMINHO_ARQUIVO e, quando gravarBanco, também pelo IDatabaseLogger T.
    /// </summary>
    public class Logger<T> where T : IDatabaseLogger, new()
    {
        public static string CAMINHO_ARQUIVO { get; set; }

        private static string NomeArquivo => typeof(T).Name.Replace("DatabaseLogger", "");

        public static void LogError(Exception exception, string mensagem, string id = "", bool gravarBanco = false)
        {
            ArquivoLog.Gravar(CAMINHO_ARQUIVO, NomeArquivo, LogLevel.Error, mensagem, exception, id);
            if (gravarBanco)
                new T().LogError(exception, mensagem, LogLevel.Error, id);
        }

        public static void LogError(Exception exception, string mensagem, bool gravarBanco)
        {
            LogError(exception, mensagem, "", gravarBanco);
        }

        public static void LogWarning(string mensagem)
        {
            ArquivoLog.Gravar(CAMINHO_ARQUIVO, NomeArquivo, LogLevel.Warning, mensagem);
        }

        public static void LogWarning(Exception exception, string mensagem)
        {
            ArquivoLog.Gravar(CAMINHO_ARQUIVO, NomeArquivo, LogLevel.Warning, mensagem, exception);
        }

        public static void LogInformation(string mensagem)
        {
            ArquivoLog.Gravar(CAMINHO_ARQUIVO, NomeArquivo, LogLevel.Information, mensagem);
        }
    }

    internal static class ArquivoLog
    {
        private static readonly object _trava = new object();

        /// <summary>
        /// Acrescenta uma linha ao arquivo do dia; sem pasta configurada, usa Logs na pasta do programa.
        /// Falhas de gravação não chegam ao chamador.
        /// </summary>
        internal static void Gravar(string pasta, string nome, LogLevel nivel, string mensagem, Exception exception = null, string id = "")
        {
            try
            {
                if (string.IsNullOrWhiteSpace(pasta))
                    pasta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
                if (!pasta.EndsWith("\\") && !pasta.EndsWith("/"))
                    pasta += Path.DirectorySeparatorChar;

                var texto = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " [" + nivel.ToString().Substring(0, 3).ToUpper() + "] "
                    + (string.IsNullOrEmpty(id) ? "" : id + " - ") + mensagem
                    + (exception == null ? "" : ": " + exception.Message + Environment.NewLine + exception.StackTrace)
                    + Environment.NewLine;

                lock (_trava)
                {
                    Directory.CreateDirectory(pasta);
                    File.AppendAllText(pasta + nome + DateTime.Now.ToString("dd-MM-yyyy") + ".log", texto);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
