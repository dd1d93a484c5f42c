using System;
using DorveTo.DTO.Processamentos.ProcessamentoRegistros;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Classe para remover registros da tabela logvenda, logvendanf, logfin e logcancel
    /// </summary>
    public static class RemoverRegistroVenda
    {
        public static bool Executar(ProcessamentoDados procDados, int filial, int caixa, long rv, string data)
        {
            try
            {
                RemoverRegistroVenda_LogVenda(procDados, filial, caixa, rv, data);
                RemoverRegistroVenda_LogFin(procDados, filial, caixa, rv, data);
                RemoverRegistroVenda_LogCancel(procDados, filial, caixa, rv, data);

                return true;
            }
            catch (System.Exception ex)
            {
                EvneNex.Util.CriarLog("Erro: " + ex.Message + " / " + ex.StackTrace, "ManutencaoRegistros",
                   "RemoverRegistroVenda");
                throw;
            }
        }

        /// <summary>
        /// Remove da tabela logcancel os dados do caixa, rv de acordo com o processamento e data de operação
        /// </summary>
        public static void RemoverRegistroVenda_LogCancel(ProcessamentoDados procDados, int filial, int caixa, long rv, string data)
        {
            string csql = "";
            try
            {
                csql = "delete from logcancel where empresa = " + filial.ToString() + " and data = '";
                csql += Convert.ToDateTime(data).ToString("yyyy-MM-dd") + "' and caixa = '" + string.Format("{0:D3}", caixa) + "' ";
                csql += "and cupom = '" + string.Format("{0:D6}", rv) + "'";

                EvneNex.Util.CriarLog($"Removendo registro LogCancel, csql: {csql}", "ManutencaoRegistros"
                    , System.Reflection.MethodBase.GetCurrentMethod().Name);

                EvneNex.Model.BaseModel.ExecutaQuery(csql);

            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Remove da tabela logfin os dados do caixa, rv de acordo com o processamento e data de operação
        /// </summary>
        public static void RemoverRegistroVenda_LogFin(ProcessamentoDados procDados, int filial, int caixa, long rv, string data)
        {
            string csql = "";
            try
            {
                csql = "delete from " + procDados.NomeTabelaLogFin + " where data = '";
                csql += Convert.ToDateTime(data).ToString("yyyy-MM-dd") + "' and caixa = '" + string.Format("{0:D3}", caixa) + "' ";
                csql += "and cupom = '" + string.Format("{0:D6}", rv) + "'";

                EvneNex.Util.CriarLog($"Removendo registro LogFin, csql: {csql}", "ManutencaoRegistros"
                    , System.Reflection.MethodBase.GetCurrentMethod().Name);

                EvneNex.Model.BaseModel.ExecutaQuery(csql);

            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Remove da tabela logvenda os dados do caixa, rv de acordo com o processamento e data de operação
        /// </summary>
        public static void RemoverRegistroVenda_LogVenda(ProcessamentoDados procDados, int filial, int caixa, long rv, string data)
        {
            string csql = "";
            try
            {
                csql = "delete from " + procDados.NomeTabelaLogVenda + " where data = '";
                csql += Convert.ToDateTime(data).ToString("yyyy-MM-dd") + "' and caixa = '" + string.Format("{0:D3}", caixa) + "' ";
                csql += "and cupom = '" + string.Format("{0:D6}", rv) + "'";

                EvneNex.Util.CriarLog($"Removendo registro LogVenda, csql: {csql}", "ManutencaoRegistros"
                    , System.Reflection.MethodBase.GetCurrentMethod().Name);

                EvneNex.Model.BaseModel.ExecutaQuery(csql);

            }
            catch (System.Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Remove da tabela logvendanf os dados do caixa, rv de acordo com o processamento e data de operação
        /// </summary>
        public static void RemoverRegistroVenda_LogVendaNf(ProcessamentoDados procDados, int filial, int caixa, long rv, string data)
        {
            string csql = "";
            try
            {
                csql = "delete from " + procDados.NomeTabelaLogVendaNf + " where data = '";
                csql += Convert.ToDateTime(data).ToString("yyyy-MM-dd") + "' and caixa = '" + string.Format("{0:D3}", caixa) + "' ";
                csql += "and cupom = '" + string.Format("{0:D6}", rv) + "'";

                EvneNex.Util.CriarLog($"Removendo registro LogVendaNf, csql: {csql}", "ManutencaoRegistros"
                    , System.Reflection.MethodBase.GetCurrentMethod().Name);

                EvneNex.Model.BaseModel.ExecutaQuery(csql);

            }
            catch (System.Exception)
            {
                throw;
            }
        }
    }
}
