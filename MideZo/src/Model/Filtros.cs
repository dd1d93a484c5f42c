/*
 * Plain holder of filter values, with Tabela, Cupom, Caixa and Loja as strings and Data as a date;
 * it has no behavior.
 */
using System;
using LinearMonitorCommons.DB;
using static LinearMonitorCommons.DB.DBHelper;

namespace MideZo.Model
{
    public class Filtros
    {
        public string Tabela { get; set; }
        public string Cupom { get; set; }
        public string Caixa { get; set; }
        public string Loja { get; set; }
        public DateTime Data { get; set; }
    }
}
