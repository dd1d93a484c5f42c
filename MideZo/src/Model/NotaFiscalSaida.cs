/*
 * Builds and runs a single INSERT ... SELECT that totals sales invoice items per product and
 * company over a date range. The rows go into a table chosen at construction. Invoice headers in
 * fa7 are joined to cgh by CFOP, to their fa8 items, and to two product tables whose names the
 * caller can swap. Errors are logged and reported as false instead of being thrown.
 */
using LinearMonitorCommons;
using System;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class NotaFiscalSaida
    {
        /// <summary>
        /// Target table of the insert. The parameterless constructor leaves it null, and the
        /// statement then has no table name.
        /// </summary>
        private string nomeTabela;

        public NotaFiscalSaida(string nomeTabela)
        {
            this.nomeTabela = nomeTabela;
        }
        public NotaFiscalSaida()
        {
        }

        public bool TodasTotalizadasPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal, string tabelaEs1, string tabelaEs1P)
        {
            string sqlExecute;


            try
            {
                // No column list is given, so the order of the selected values must match the
                // target table's column order. The literal zeros fill positions with a constant.
                sqlExecute = "insert into " + nomeTabela + " ";
                sqlExecute = sqlExecute + "select ";
                sqlExecute = sqlExecute + "fa8.es1_cod, ";
                sqlExecute = sqlExecute + "es1p_rel.es1_familia, ";
                sqlExecute = sqlExecute + "es1p_rel.es1_departamento, ";
                sqlExecute = sqlExecute + "0, ";
                sqlExecute = sqlExecute + "sum(fa8.fa8_quant) as quant, ";
                sqlExecute = sqlExecute + "sum(fa8.fa8_vtotaldesc) as total, ";
                sqlExecute = sqlExecute + "0, ";
                sqlExecute = sqlExecute + "0, ";
                sqlExecute = sqlExecute + "es1p_rel.es1_secao, ";
                sqlExecute = sqlExecute + "0, ";
                // Cost and purchase price are weighted by quantity: 3 units at 2.50 add 7.50 to
                // prcusto.
                sqlExecute = sqlExecute + "sum(fa8.fa8_quant * fa8.es1_prcusto) as prcusto, ";
                sqlExecute = sqlExecute + "sum(fa8.fa8_quant * fa8.es1_prcompra) as prcompra, ";
                sqlExecute = sqlExecute + "es1_rel.cg2_cod, ";
                sqlExecute = sqlExecute + "sum(fa8.es1_pmz * fa8.fa8_quant) as pmz, ";
                sqlExecute = sqlExecute + "fa7.cg1_cod, ";
                sqlExecute = sqlExecute + "fa7.cgv_cod, ";
                sqlExecute = sqlExecute + "es1p_rel.es1_tipo,es1_rel.cg9_cod,fa8.fa7_empresa ";
                sqlExecute = sqlExecute + "from cgh ";
                sqlExecute = sqlExecute + "inner join fa7 on cgh.cgh_cod = fa7.fa7_cfop ";
                // An item belongs to a header only when number, series, company and date all
                // match, with the header's emission date equal to the item date.
                sqlExecute = sqlExecute + "inner join fa8 on fa7.fa7_num = fa8.fa7_num and fa7.fa7_serie = fa8.fa7_serie and fa7.fa7_emis = fa8.fa8_data and fa8.fa7_empresa = fa7.fa7_empresa ";
                sqlExecute = sqlExecute + "inner join " + tabelaEs1 + " es1_rel on es1_rel.es1_cod = fa8.es1_cod and es1_rel.es1_empresa = fa8.fa7_empresa ";
                sqlExecute = sqlExecute + "inner join " + tabelaEs1P + " es1p_rel on es1p_rel.es1_cod = fa8.es1_cod ";
                sqlExecute = sqlExecute + "where ";
                // Cancelled headers (status 'C') are left out, and only CFOPs flagged cgh_venda =
                // '1' count.
                sqlExecute = sqlExecute + "fa7.fa7_status <> 'C' and cgh.cgh_venda = '1' ";
                // BETWEEN includes both the first and the last day.
                sqlExecute = sqlExecute + "and fa7.fa7_emis between '" + Helper.FormataData(dataInicial) + "' and '" + Helper.FormataData(dataFinal) + "' ";
                sqlExecute = sqlExecute + "and es1_rel.es1_empresa = " + codigoEmpresa + " ";
                // Produces one row per product and company.
                sqlExecute = sqlExecute + "group by fa8.es1_cod, fa7.fa7_empresa";

                // True means the statement ran, not that any row was inserted.
                DBHelper.ExecutaInstrucaoSQL(sqlExecute);
                return true;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }

        }

        public bool TodasTotalizadasPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal)
        {
           // Uses the default product tables es1 and es1p.
           return TodasTotalizadasPorProduto(codigoEmpresa, dataInicial, dataFinal, "es1", "es1p");
        }


    }
}
