/*
 * Writes messages to a text log in a logMonitor folder under the application base directory,
 * rotating it by size. Generico picks an [INFO], [ALERTA] or [ERROR] prefix from a
 * MonitorException's type. Excecao adds the stack trace and inner exception. Every write path ends
 * in EscreverLog, which swallows its own failures. RegistrarFalhaWSLinear first records the error
 * on a configuration object and logs only if that fails.
 */
using LinearMonitorCommons;
using EvneNex.Model;
using System;
using System.IO;
using EvneNex;

namespace LinearMonitorCommons
{
    /// <summary>
    /// Classes e funções para exceções genéricas de tratamento de erro
    /// </summary>
    public class TrataErro
    {
        public static void Generico(MonitorException ex)
        {
            // A type outside the three listed values, such as one cast from 5, writes nothing.
            switch (ex.Type)
            {
                case MonitorExceptionEnum.Types.Info:
                    Info(ex.Message);
                    break;
                case MonitorExceptionEnum.Types.Alerta:
                    Alerta(ex.Message);
                    break;
                case MonitorExceptionEnum.Types.Erro:
                    Excecao(ex);
                    break;
            }
        }

        public static void Info(string msg)
        {
            EscreverLog(String.Format("{0} {1}", "[INFO]", msg));
        }

        public static void Alerta(string msg)
        {
            EscreverLog(String.Format("{0} {1}", "[ALERTA]", msg));
        }

        public static void Excecao(Exception ex)
        {
            // A null InnerException formats as an empty third line.
            Excecao(String.Format("{0}\n{1}\n{2}", ex.Message, ex.StackTrace, ex.InnerException));
        }

        public static void Excecao(string msg)
        {
            EscreverLog(String.Format("{0} {1}", "[ERROR]", msg));
        }

        public static void EscreverLog(String msg)
        {
            try
            {
                string diretorio = AppDomain.CurrentDomain.BaseDirectory + @"logMonitor\";
                string localLog = diretorio + "logMonitor.txt";
                string localOldLog = localLog.Replace(".txt", "") + "_old.txt";

                if (!Directory.Exists(diretorio))
                    Directory.CreateDirectory(diretorio);

                // A logMonitor.txt sitting directly in the base directory is deleted on every
                // call; only the copy inside logMonitor\ is written.
                if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "logMonitor.txt"))
                    File.Delete(AppDomain.CurrentDomain.BaseDirectory + "logMonitor.txt");

                //Arquivo maior que 10 mb rotaciona log
                if (File.Exists(localLog) && TrataErro.RecuperaTamanhoArquivo(localLog) > 10000000)
                {
                    // File.Move throws when the destination exists, so the previous _old file is
                    // removed first; only one older generation is kept.
                    if (File.Exists(localOldLog))
                        File.Delete(localOldLog);

                    // Once the file is moved away, AppendText below creates a fresh
                    // logMonitor.txt.
                    File.Move(localLog, localOldLog);
                }

                using (StreamWriter wrt = File.AppendText(localLog))
                {
                    // Date and time use the current culture's long formats from DateTime.Now.
                    wrt.Write("\r\nLog: {0} às {1}",
                        DateTime.Now.ToLongDateString(), DateTime.Now.ToLongTimeString());
                    wrt.WriteLine("\n{0}", msg);
                    wrt.WriteLine("------------------------------------------------------------------------------");
                }
            }
            catch (Exception)
            {
                //Não faz nada em caso de falha no arquivo,
                //Caso não há nada para não travar o resto
            }
        }

        /// <summary>
        /// Throws IOException when the file is missing. EscreverLog checks File.Exists first, so
        /// this happens only if the file disappears between the two checks, and the message is then
        /// dropped by EscreverLog's catch.
        /// </summary>
        private static long RecuperaTamanhoArquivo(string arquivo)
        {
            try
            {
                if (File.Exists(arquivo))
                {
                    FileInfo info = new FileInfo(arquivo);
                    return info.Length;
                }
                else
                {
                    throw new IOException("Arquivo " + arquivo + " não encontrado.");
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Marca a configuração com erro e registra-o no log.
        /// Caso não seja possível atualizar os dados, grava o erro
        /// da aplicação no log do monitor.
        /// </summary>
        /// <param name="ex">Exceção gerada</param>
        /// <param name="configuracao">Configuração do objeto/thread</param>
        public static void RegistrarFalhaWSLinear(Exception ex, ConfiguracaoWSLinear configuracao)
        {
            try
            {
                configuracao.PossuiErro = true;
                // A timestamp from DateTime.Now is prepended to the message and stack trace before
                // saving.
                configuracao.MensagemErro = String.Format("{0} Erro: {1} \n {2}", DateTime.Now, ex.Message, ex.StackTrace);
                configuracao.Gravar();
            }
            catch (Exception e)
            {
                // Both the original failure and the one raised while saving are logged, so neither
                // is lost.
                TrataErro.Excecao(ex);
                TrataErro.Excecao(e);
            }
        }
    }
}
