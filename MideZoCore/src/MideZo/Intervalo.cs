/*
 * Returns timer intervals for the background service, in milliseconds judging by the existing
 * comment, shorter while a debugger is attached.
 */
using System.Diagnostics;

namespace MideZo
{
    public static class Intervalo
    {
        #region variaveis dos tempo da thread BackgroundServiceNovo do serviços
        public static double AtualizarTarefas()
        {
            return Debugger.IsAttached ? 6000 : 600000;
        }

        public static double PostarRespostas()
        {
            return Debugger.IsAttached ? 60000 : 600000; // Depuração 60s 
        }

        public static double ExecutarTarefas()
        {
            return Debugger.IsAttached ? 30000 : 600000;
        }

        public static double ExecutarProcessamentos()
        {
            // Both branches give 5000, so debugging leaves this interval unchanged.
            return Debugger.IsAttached ? 5000 : 5000;
        }
        #endregion
    }
}
