/*
 * Builds per-branch, per-month log table names, padding the branch to three digits.
 */
using ZenriVan.Models;
using ZenriVan.Repositories;
using GalnoNor.Services;
using System;

namespace ZenriVan.Services
{
    public class NomesTabelaService
    {
        public string TabelaLogVenda(int filial, DateTime data)
        {
            // The venda name puts month before year (MMyy), while cfe and fin use yyMM: branch 7
            // in month 03 of year 24 gives log007venda0324 but log007cfe2403.
            return string.Format("log{0:000}venda{1:MMyy}", filial, (data));
        }
        public string TabelaLogCfe(int filial, DateTime data)
        {
            return string.Format("log{0:000}cfe{1:yyMM}", filial, (data));
        }
        public string TabelaLogFin(int filial, DateTime data)
        {
            return string.Format("log{0:000}fin{1:yyMM}", filial, (data));
        }
        public string TabelaLogTef(DateTime data)
        {
            return string.Format("logtef{0:yyMM}", data);
        }
    }
}
