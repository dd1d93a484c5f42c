/*
 * Builds a sale key of the form LJ<store>DT<yyyy-MM-dd>CX<register>RV<number>, either in C# from
 * values or as a SQL CONCAT expression over a sales table alias.
 */
namespace ZenriVan.Services
{
    using System;

    public class CupomUnicoService
    {
        public static string Construir(int loja, DateTime data, int caixa, int rv)
        {
            // Padding only widens: store 5, register 12 and rv 345 give LJ005, CX012 and RV000345,
            // while a store of 1234 stays four digits.
            return string.Format("LJ{0}DT{1}CX{2}RV{3}", loja.ToString("000"), data.ToString("yyyy-MM-dd"), caixa.ToString("000"), rv.ToString("000000"));
        }

        public static string RecuperaComoColuna(string apelidoTabelaVenda)
        {
            return $" CONCAT('LJ',LPAD(CAST({apelidoTabelaVenda}.loja AS UNSIGNED),3,'0'),'DT',{apelidoTabelaVenda}.data,'CX',LPAD(CAST({apelidoTabelaVenda}.caixa AS UNSIGNED),3,'0'),'RV',LPAD(CAST({apelidoTabelaVenda}.cupom AS UNSIGNED),6,'0')) ";
        }
    }
}
