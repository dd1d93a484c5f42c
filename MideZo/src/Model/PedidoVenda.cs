/*
 * Fills a summary table, named at construction, with sales totals per product for one company and
 * date range. It does this with a single insert ... select run on the database. The overload
 * without table names reads product data from es1 and es1p.
 */
using Newtonsoft.Json;
using System;
using System.Linq;
using System.Reflection;
using EvneNex.DB;


namespace MideZo.Model
{
    public class PedidoVenda
    {
        private readonly string nomeTabela;

        public PedidoVenda(string nomeTabela)
        {
            this.nomeTabela = nomeTabela;
        }

        /// <summary>
        /// Inserts one row per product and company. It takes lines of type-0 orders dated within
        /// the inclusive range, with positive quantity, a header not 'Cancelado' and a line not
        /// cancelled. The insert names no columns, so the select-list order, literal zeros
        /// included, must match the target table's columns. On any error it logs and returns false
        /// instead of throwing.
        /// </summary>
        public bool TodosTotalizadosPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal, string tabelaEs1, string tabelaEs1P)
        {
            try
            {
                string sql = "insert into " + this.nomeTabela + " ";
                sql += " select  pv2.es1_cod, es1p_rel.es1_familia, es1p_rel.es1_departamento, 0, sum(pv2.pv2_quant) as quant";
                sql += ", sum(round(pv2.pv2_totitem,2)) as total, 0,0, es1p_rel.es1_secao, 0";
                // These totals weight the per-unit values stored on each line by its quantity. For
                // example, 3 units at cost 4 add 12 to prcusto.
                sql += ", sum(pv2.pv2_quant * pv2.es1_prcusto) as prcusto , sum(pv2.pv2_quant * pv2.es1_prcompra) as prcompra";
                sql += ", es1_rel.cg2_cod, sum(pv2.pv2_quant * pv2.es1_pmz)as pmz, pv1.cg1_cod, pv1.cgv_cod, es1p_rel.es1_tipo";
                sql += ",es1_rel.cg9_cod,pv2.pv1_empresa ";
                sql += "from pv1 ";
                sql += "inner join pv2 on pv1.pv1_cod = pv2.pv1_cod and pv1.pv1_empresa = pv2.pv1_empresa ";
                sql += "inner join " + tabelaEs1 + " es1_rel on es1_rel.es1_cod = pv2.es1_cod  and es1_rel.es1_empresa = pv2.pv1_empresa ";
                sql += "inner join " + tabelaEs1P + " es1p_rel on es1_rel.es1_cod = es1p_rel.es1_cod ";
                sql += "where   pv1.pv1_tipo = 0 and pv2.pv2_quant > 0 ";
                sql += "and pv1.pv1_data between '" + LinearMonitorCommons.Helper.FormataData(dataInicial) + "' and '" + LinearMonitorCommons.Helper.FormataData(dataFinal) + "' ";
                sql += "and pv1.pv1_status <> 'Cancelado' ";
                sql += "and pv2.pv2_cancelado = 0 ";
                sql += string.Format("and es1_rel.es1_empresa = {0} ", codigoEmpresa);
                sql += "group by pv2.es1_cod, pv2.pv1_empresa";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql, false);
                return true;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return false;
            }
        }

        public bool TodosTotalizadosPorProduto(long codigoEmpresa, DateTime dataInicial, DateTime dataFinal)
        {
            return this.TodosTotalizadosPorProduto(codigoEmpresa, dataInicial, dataFinal, "es1", "es1p");
        }
    }
}
