/*
 * Works out the next RV number for one PDV caixa by reading the highest number already recorded
 * for it in four log sources, taking the largest and adding one. Each monthly source is read from
 * the current month's table first, and from the previous month's table only when that read yields
 * 0. Each value found and the chosen result are written to the log, and any exception ends the
 * work with a return of 0.
 */
using System;
using System.Windows.Forms;

namespace DorveTo.ValidacaoPDV {
    public partial class clsValidarPDV {
        /// <summary>
        /// The result is the largest RV or cupom found plus one, and 0 signals that an exception
        /// was caught.
        /// </summary>
        private long ValidarNumeracaoRV(dynamic _clsdadospdv) {
            try {
                string tabela = "";
                long rvcaixaprincipal = Convert.ToInt32(_clsdadospdv.Caixa);
                long rvarqs = 0;
                long rvlogcfe = 0;
                long rvlogvenda = 0;
                long rvlogcnf = 0;
                long rvretorno = 0;
                EvneNex.Util.CriarLog("Iniciando validação de numeração de RV do caixa " + rvcaixaprincipal.ToString("000"), "clsValidarPDV", "ValidarNumeracaoRV");
                // The wslinear table name carries the month and then the two-digit year, and the
                // date filter limits rows to that month from its first day.
                tabela = "wslinear" + DateTime.Now.ToString("MMyy") + "_arqs";
                rvarqs = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = " + Convert.ToInt32(_clsdadospdv.Caixa) + " and loja = " + Convert.ToInt32(_clsdadospdv.empresapdv.Filial) + " and data >= '" + DateTime.Now.ToString("yyyy-MM") + "-01'", "max(rv) as rv", "N", "rv"));
                // A 0 here is taken to mean nothing was found this month, for example early in a
                // new month, so the previous month's table and start date are queried instead.
                if (rvarqs == 0) {
                    tabela = "wslinear" + DateTime.Now.AddMonths(-1).ToString("MMyy") + "_arqs";
                    rvarqs = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = " + Convert.ToInt32(_clsdadospdv.Caixa) + " and loja = " + Convert.ToInt32(_clsdadospdv.empresapdv.Filial) + " and data >= '" + DateTime.Now.AddMonths(-1).ToString("yyyy-MM") + "-01'", "max(rv) as rv", "N", "rv"));
                }
                EvneNex.Util.CriarLog("Validação do caixa " + rvcaixaprincipal.ToString("000") + " WSArqs: " + rvarqs.ToString(), "clsValidarPDV", "ValidarNumeracaoRV");
                // Unlike the wslinear and venda names, the cfe table name puts the two-digit year
                // before the month, and caixa is compared as a zero-padded string, so caixa 4
                // becomes '004'.
                tabela = "log" + Convert.ToInt32(_clsdadospdv.empresapdv.Filial).ToString("000") + "cfe" + DateTime.Now.ToString("yyMM");
                rvlogcfe = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = '" + Convert.ToInt32(_clsdadospdv.Caixa).ToString("000") + "'", "max(rv) as rv", "N", "rv"));
                if (rvlogcfe == 0) {
                    tabela = "log" + Convert.ToInt32(_clsdadospdv.empresapdv.Filial).ToString("000") + "cfe" + DateTime.Now.AddMonths(-1).ToString("yyMM");
                    rvlogcfe = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = '" + Convert.ToInt32(_clsdadospdv.Caixa).ToString("000") + "'", "max(rv) as rv", "N", "rv"));
                }
                EvneNex.Util.CriarLog("Validação do caixa " + rvcaixaprincipal.ToString("000") + " LogCFe: " + rvlogcfe.ToString(), "clsValidarPDV", "ValidarNumeracaoRV");
                // The venda log keeps its sequence as cupom rather than rv, so its highest cupom
                // competes with the RV values.
                tabela = "log" + Convert.ToInt32(_clsdadospdv.empresapdv.Filial).ToString("000") + "venda" + DateTime.Now.ToString("MMyy");
                rvlogvenda = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = '" + Convert.ToInt32(_clsdadospdv.Caixa).ToString("000") + "'", "max(cupom) as cupom", "N", "cupom"));
                if (rvlogvenda == 0) {
                    tabela = "log" + Convert.ToInt32(_clsdadospdv.empresapdv.Filial).ToString("000") + "venda" + DateTime.Now.AddMonths(-1).ToString("MMyy");
                    rvlogvenda = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "caixa = '" + Convert.ToInt32(_clsdadospdv.Caixa).ToString("000") + "'", "max(cupom) as cupom", "N", "cupom"));
                }
                EvneNex.Util.CriarLog("Validação do caixa " + rvcaixaprincipal.ToString("000") + " LogVenda: " + rvlogvenda.ToString(), "clsValidarPDV", "ValidarNumeracaoRV");
                // logcnf is one table not split by month, so a rolling 31-day window from midnight
                // takes the place of the previous-month fallback.
                tabela = "logcnf";
                rvlogcnf = Convert.ToInt64(EvneNex.DB.DBHelper.LerNome(tabela, "empresa = " + Convert.ToInt32(_clsdadospdv.empresapdv.Filial) + " and caixa = '" + Convert.ToInt32(_clsdadospdv.Caixa).ToString("000") + "' and data >= '" + DateTime.Now.AddDays(-31).ToString("yyyy-MM-dd") + " 00:00:00'", "max(cupom) as cupom", "N", "cupom"));
                EvneNex.Util.CriarLog("Validação do caixa " + rvcaixaprincipal.ToString("000") + " LogCnf: " + rvlogcnf.ToString(), "clsValidarPDV", "ValidarNumeracaoRV");
                // The new RV follows whichever source has advanced furthest, and a 0 from any
                // source never wins.
                rvretorno = rvarqs;
                if (rvlogcfe > rvretorno) {
                    rvretorno = rvlogcfe;
                }
                if (rvlogvenda > rvretorno) {
                    rvretorno = rvlogvenda;
                }
                if (rvlogcnf > rvretorno) {
                    rvretorno = rvlogcnf;
                }
                rvretorno += 1;
                // A largest value of 999998 gives 999999, which resets to 1, so the number stays
                // within six digits.
                if (rvretorno >= 999999) {
                    rvretorno = 1;
                }
                EvneNex.Util.CriarLog("Validação do caixa " + rvcaixaprincipal.ToString("000") + " RV a ser utilizado: " + rvretorno.ToString(), "clsValidarPDV", "ValidarNumeracaoRV");
                return rvretorno;
            } catch (Exception erro) {
                EvneNex.Util.CriarLog("Falha ao sincronizar numeração de RV: " + erro.Message + " / " + erro.StackTrace, "clsValidarPDV", "ValidarNumeracaoRV");
                return 0;
            }
        }
    }
}
