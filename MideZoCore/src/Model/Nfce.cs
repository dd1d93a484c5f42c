/*
 * Counts num_nfce values per caixa and loja over a date range into a scratch table and returns
 * that table's name. It returns an empty string when a needed month table is absent or anything
 * fails. Month tables are named wslinear followed by a two-digit month, a two-digit year and
 * _arqs. Only rows with tipo_arq 2 and status_arq 9 are counted.
 */
using MideZo.Core;
using LinearMonitorCommons.Model;
using System;
using System.Reflection;
using EvneNex.DB;
using Helper = LinearMonitorCommons.Helper;

namespace MideZo.Core.Model
{
    public class Nfce
    {
        /// <summary>
        /// Realiza filtro de arquivos(logs) por periodo. Retorna o nome da tabela criada e com os campos selecionados
        /// </summary>
        public static string RecuperaLogsPeriodo(DateTime dataInicial, DateTime dataFinal)
        {
            //Cria tabela com os registros que deseja consultar
            string tabelaTemp = "wslinear_periodo_temporaria";
            try
            {
                // For example, March of a year ending in 24 gives wslinear0324_arqs. Substring(2)
                // keeps the last two digits of a four-digit year.
                string tableArqsInicial = string.Format("wslinear{0}{1}_arqs", dataInicial.Month.ToString("D2"), dataInicial.Year.ToString().Substring(2));
                string tableArqsFinal = string.Format("wslinear{0}{1}_arqs", dataFinal.Month.ToString("D2"), dataFinal.Date.Year.ToString().Substring(2));
                using(var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The fixed scratch table is dropped and created again on every call, so each
                    // call replaces the previous result.
                    string Sql = "drop table if exists " + tabelaTemp;

                    DBHelper.ExecutaInstrucaoSQL(Sql, conn);
                    Sql = "create table " + tabelaTemp;
                    // Month and year are compared. A range across several months reads
                    // every month table from the first to the last.
                    var filtrouTabelaMes = dataInicial.Month == dataFinal.Month && dataInicial.Year == dataFinal.Year;

                    if (!filtrouTabelaMes)
                    {
                        // The method gives up here only when both end tables are missing.
                        if (!BaseModel.TabelaExiste(tableArqsInicial) && !BaseModel.TabelaExiste(tableArqsFinal))
                            return string.Empty;

                        // The first month counts from dataInicial onward, months in between are
                        // counted whole, and the last month counts up to dataFinal. Each part is
                        // grouped by caixa and loja and stacked with union all, so a given caixa
                        // and loja can appear once per month.
                        Sql += " select * from (";
                        Sql += " select ws.caixa , ws.loja ,  count(ws.num_nfce) as totalnfce, data";
                        Sql += string.Format(" from {0} ws", tableArqsInicial);
                        Sql += string.Format(" where ws.tipo_arq = 2 and ws.status_arq = 9 and data >= '{0}'", Helper.FormataData(dataInicial));
                        Sql += " group by ws.caixa, ws.loja";
                        // For example, a range from January to April visits February and March,
                        // and a missing middle table is skipped.
                        for (var mes = new DateTime(dataInicial.Year, dataInicial.Month, 1).AddMonths(1); mes < new DateTime(dataFinal.Year, dataFinal.Month, 1); mes = mes.AddMonths(1))
                        {
                            string tableArqsMes = string.Format("wslinear{0}{1}_arqs", mes.Month.ToString("D2"), mes.Year.ToString().Substring(2));
                            if (!BaseModel.TabelaExiste(tableArqsMes))
                                continue;
                            Sql += " union all";
                            Sql += " select ws.caixa , ws.loja ,  count(ws.num_nfce) as totalnfce, data";
                            Sql += string.Format(" from {0} ws", tableArqsMes);
                            Sql += " where ws.tipo_arq = 2 and ws.status_arq = 9";
                            Sql += " group by ws.caixa, ws.loja";
                        }
                        Sql += " union all";
                        Sql += " select ws.caixa , ws.loja ,  count(ws.num_nfce) as totalnfce, data";
                        Sql += string.Format(" from {0} ws", tableArqsFinal);
                        Sql += string.Format(" where ws.tipo_arq = 2 and ws.status_arq = 9 and data <= '{0}'", Helper.FormataData(dataFinal));
                        Sql += " group by ws.caixa, ws.loja";
                        Sql += ") as t ";
                    }
                    else
                    {
                        // Within a single month, one table is filtered with between on both dates.
                        if (!BaseModel.TabelaExiste(tableArqsFinal))
                            return string.Empty;
                        Sql += "select ws.caixa , ws.loja ,  count(ws.num_nfce) as totalnfce";
                        Sql += string.Format(" from {0} ws", tableArqsFinal);
                        Sql += string.Format(" where ws.tipo_arq = 2 and ws.status_arq = 9 and data between '{0}' and '{1}'", Helper.FormataData(dataInicial), Helper.FormataData(dataFinal));
                        Sql += " group by ws.caixa, ws.loja";
                    }

                    DBHelper.ExecutaInstrucaoSQL(Sql, conn);
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and reported as an empty string, the same as a missing
                // table, instead of throwing.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return string.Empty;
            }
            return tabelaTemp;
        }
    }
}
