/*
 * Builds the names of per-month tables from a date, padding the branch to three digits (7 becomes
 * 007). The venda and ws tables use MMyy, while cfe, fin and tef use yyMM.
 */
using System;

namespace EvneNex.Services
{
    public class NomesTabelaService
    {
        public static string TabelaLogVenda(int filial, DateTime data)
        {
            return $"log{filial:000}venda{data:MMyy}";
        }

        public static string TabelaLogVendaRes(int filial, DateTime data)
        {
            return $"log{filial:000}venda{data:MMyy}res";
        }
        
        public static string TabelaLogCfe(int filial, DateTime data)
        {
            return $"log{filial:000}cfe{data:yyMM}";
        }

        public static string TabelaLogFin(int filial, DateTime data)
        {
            return $"log{filial:000}fin{data:yyMM}";
        }

        public static string TabelaLogTef(DateTime data)
        {
            return $"logtef{data:yyMM}";
        }

        public static string TabelaWsArqs(DateTime data)
        {
            // The name has no branch part, so one table holds every branch for that month.
            return $"wslinear{data:MMyy}_arqs";
        }
    }
}
