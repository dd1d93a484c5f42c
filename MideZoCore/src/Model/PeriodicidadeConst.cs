/*
 * Integer codes for how often a task repeats; Tarefa adds codes other than 0 and 999 as days to
 * compute the next run, and sends DIARIO with a minute interval down a separate minutes path.
 */
namespace MideZo.Core.Model
{
    public abstract class PeriodicidadeConst
    {
        public static int EXECUCAO_UNICA = 0;
        public static int DIARIO = 1;
        public static int SEMANAL = 7;
        public static int QUINZENAL = 15;
        public static int MENSAL = 30;
        public static int BIMESTRAL = 60;
        public static int TRIMESTRAL = 90;
        public static int SEMESTRAL = 180;
        public static int ANUAL = 365;
        public static int PROGRAMADA = 999;
    }
}
