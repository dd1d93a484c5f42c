using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;
using EvneNex.DB;
using ZenriVan.Enums;
using ZenriVan.Services.Mercafacil;
using ZenriVan.Services; 

namespace ZenriVan.Models.Mercafacil
{
    /// <summary>
    /// Only Coupon is a DataMember. DataHora is also JsonIgnore, so it stays internal for
    /// processing.
    /// </summary>
    [DataContract]
    public class Cancelamento
    {
        /// <summary>
        /// Static, so one instance resolves table names for every call.
        /// </summary>
        private static NomesTabelaService _tabelaService = new NomesTabelaService();

        [DataMember(Name = "coupon")]
        public string Coupon { get; set; }
        [Newtonsoft.Json.JsonIgnore]
        public DateTime DataHora { get; set; }

        /// <summary>
        /// Expects the coupon and datahora aliases produced by QueryBuscaLote.
        /// </summary>
        private static Cancelamento Preencher(IDataReader reader)
        {
            return new Cancelamento()
            {
                Coupon = reader["coupon"].ToString(),
                DataHora = (DateTime)reader["datahora"]
            };
        }
        /// <summary>
        /// Carrega cupons cancelados em um determinado período, onde houve alguma falha
        /// </summary>
        /// <param name="loja">código da filial</param>
        /// <param name="dataInicio">lote de data inicio</param>
        /// <param name="dataFim">lote de data fim</param>
        /// <returns>lista de cancelamentos para serem enviados</returns>
        public static List<Cancelamento> CarregarLote(int loja, DateTime dataInicio, DateTime dataFim)
        {
            // The loop starts on the first of dataInicio's month so a mid-month start still visits
            // that month's table. For example, 2020-03-15 to 2020-05-02 visits March, April and
            // May. The exact range is applied afterwards by the between filter.
            List<Cancelamento> lote = new List<Cancelamento>();

            // Percorre as tabelas mensais de log de venda do período
            for (DateTime dataFila = new DateTime(dataInicio.Year, dataInicio.Month, 1); dataFila < dataFim; dataFila = dataFila.AddMonths(1))
            {
                string tabelaLogVenda = _tabelaService.TabelaLogVenda(loja, dataFila);

                //requisito minimo necessário para efetuar o processamento 
                if (!DBHelper.TabelaExistente(tabelaLogVenda))
                    continue;

                // The date filter is appended after the WHERE of QueryBuscaLote, hence it starts
                // with "and". between includes both ends, to the second.
                string sql = QueryBuscaLote(loja, tabelaLogVenda, _tabelaService.TabelaMercafacilCuponsPendentes());
                sql += $" and CAST(CONCAT(v.data, ' ',v.hora) AS DATETIME) between '{dataInicio:yyyy-MM-dd HH:mm:ss}' and '{dataFim:yyyy-MM-dd HH:mm:ss}'";

                // A separate connection per month table, closed by using before the next month
                // starts.
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.local))
                using (IDataReader dataReader = DBHelper.RecuperaReader(sql, connection))
                {
                    while (dataReader.Read())
                    {
                        lote.Add(Preencher(dataReader));
                    }
                }
            }
            return lote;
        }

        /// <summary>
        /// Monta a query que busca os cupons cancelados do log de venda que ainda não constam na tabela de pendentes.
        /// </summary>
        /// <param name="loja">Loja da busca</param>
        /// <param name="logvenda">Tabela do log venda o qual essa busca será feita</param>
        /// <param name="tabelaMercafacilPendentes">Tabela de cupons pendentes</param>
        /// <returns>Query de busca do lote</returns>
        private static string QueryBuscaLote(int loja, string logvenda, string tabelaMercafacilPendentes)
        {
            // Builds coupon as LJ, branch padded to three digits, DT, date, CX, till, RV and
            // receipt as stored; e.g. branch 7, till 3 gives LJ007DT<data>CX3RV<cupom>. Only
            // receipts with reproccanc = 1 whose lowest tipo in the group is 2 are taken. Receipts
            // already in the pending table are dropped, matched numerically so "000125" and "125"
            // are equal.
            return "SELECT CONCAT('LJ',LPAD(CAST(v.loja AS UNSIGNED),3,'0'),'DT',v.data,'CX',v.caixa,'RV',v.cupom) AS coupon, " +
                   "CAST(CONCAT(v.data,' ',v.hora) AS DATETIME) AS datahora " +
                   "FROM (SELECT caixa, loja,DATA, hora, cupom FROM " + logvenda + " a " +
                   "WHERE a.reproccanc = 1 GROUP BY cupom, DATA, caixa, loja HAVING MIN(a.tipo) = 2 ) v " +
                   $"LEFT JOIN {tabelaMercafacilPendentes} p ON p.`data` = v.data AND CAST(p.cupom AS UNSIGNED) = CAST(v.cupom AS UNSIGNED) AND p.caixa = v.caixa AND p.loja = {loja} " +
                   "WHERE p.cupom IS null ";
        }

        /// <summary>
        /// Carrega Cupons Pendentes já identificados
        /// </summary>
        /// <param name="loja"></param>
        /// <param name="lote"></param>
        /// <returns></returns>
        internal static int CarregarLotePendentes(int loja, ref List<Cancelamento> lote)
        {
            // Appends to the given list and returns only the number of rows added by this call. A
            // null list is replaced, and the caller sees the new list through ref.
            int contador = 0;
            if (lote == null)
                lote = new List<Cancelamento>();

            // One pass per year-month that has pending cancellations for this branch.
            foreach (DateTime dataFila in BuscarDatasPendentes(loja))
            {
                string tabelaLogVenda = _tabelaService.TabelaLogVenda(loja, dataFila);

                //requisito minimo necessário para efetuar o processamento 
                if (!DBHelper.TabelaExistente(tabelaLogVenda))
                    continue;

                // A month without its sent-receipts table is skipped, because the query below only
                // returns coupons present in that table.
                string tabelaCuponsEnviados = NomeTabelaCuponsEnviadosMercafacil(dataFila);
                if (!DBHelper.TabelaExistente(tabelaCuponsEnviados))
                    continue;

                // Only pending coupons whose receipt appears both in the month's sale log and in
                // the sent table are returned. Others are not returned by this run.
                string sql = QueryBuscaPendentes(loja, _tabelaService.TabelaMercafacilCancelamentosPendentes(), tabelaLogVenda, tabelaCuponsEnviados);

                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.local))
                using (IDataReader dataReader = DBHelper.RecuperaReader(sql, connection))
                {
                    while (dataReader.Read())
                    {
                        // Reads the alias data from QueryBuscaPendentes, not datahora as Preencher
                        // does. It is v.data without v.hora, so DataHora has no time of day here.
                        lote.Add(new Cancelamento()
                        {
                            Coupon = dataReader["coupon"].ToString(),
                            DataHora = (DateTime)dataReader["data"]
                        });
                        contador++;
                    }
                }
            }
            return contador;
        }

        private static List<DateTime> BuscarDatasPendentes(int loja)
        {
            List<DateTime> lst = new List<DateTime>();

            string sql = QueryBuscarDatasPendentes(loja, _tabelaService.TabelaMercafacilCancelamentosPendentes());

            using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.local))
            using (IDataReader dataReader = DBHelper.RecuperaReader(sql, connection))
            {
                while (dataReader.Read())
                {
                    // Appending -01 turns the year-month text into the first of that month, e.g.
                    // "2020-04" becomes 2020-04-01.
                    DateTime dt = Convert.ToDateTime(dataReader["mes_ano"].ToString() + "-01");
                    lst.Add(dt);
                }
            }

            return lst;
        }

        /// <summary>
        /// Monta a query para obter as datas dos cupons que precisam ser cancelados para aquela filial.
        /// </summary>
        /// <param name="loja"></param>
        /// <param name="tabelaCancelamentosPendentes">Tabela de controle dos cupons que precisam ser cancelados</param>
        /// <returns></returns>
        private static string QueryBuscarDatasPendentes(int loja, string tabelaCancelamentosPendentes)
        {
            // Takes the text after DT, cuts it before CX and keeps the first two dash-separated
            // parts. LJ007DT2020-04-15CX3RV000125 gives 2020-04. GROUP BY returns each month only
            // once.
            var queryBusca = "SELECT SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2) AS mes_ano " +
                             "FROM " + tabelaCancelamentosPendentes + " p " +
                             $"where loja = {loja} GROUP BY SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2)";

            return queryBusca;
        }

        /// <summary>
        /// Carrega cupons cancelados que foram marcados durante a exportação de logs, mas que não foram identificados
        /// </summary>
        /// <param name="loja"></param>
        /// <returns>lista de cancelamentos para serem enviados</returns>
        internal static List<Cancelamento> CarregarLotePendentes(int loja)
        {
            // Wraps the ref overload and discards the count it returns.
            var lote = new List<Cancelamento>();
            CarregarLotePendentes(loja, ref lote);
            return lote;
        }

        /// <summary>
        /// Monta o nome da tabela de cupons enviados mensal
        /// </summary>
        /// <param name="dataFila">Data inicial que a fila deve considerar</param>
        /// <returns></returns>
        private static string NomeTabelaCuponsEnviadosMercafacil(DateTime dataFila)
        {
            // Normalized to the first day, though only month and two-digit year reach the table
            // name.
            DateTime dataInicial = new DateTime(dataFila.Year, dataFila.Month, 1);

            return TipoIntegracao.MERCAFACIL.ToNomeIntegracao().ToLower() +       // mercafacil
                   dataInicial.ToString("MMyy") + "_" +                           // 0420
                   "cupons".ToLower() + "_" +                                     // cupons
                   TipoFila.enviados.ToString();                                  // enviados
        }

        /// <summary>
        /// Query que busca descobrir os cupons que precisam ser cancelados no MF.
        /// </summary>
        /// <param name="loja">Loja da busca</param>
        /// <param name="tabelaPendentes">Tabela de controle dos cupons que precisam ser cancelados</param>
        /// <param name="logVenda">Tabela do log venda o qual essa busca será feita</param>
        /// <param name="tabelaCuponsEnviados">Tabela dos cupons enviados ao MF nessa data</param>
        /// <returns>Query de busca dos cancelamentos</returns>        
        private static string QueryBuscaPendentes(int loja, string tabelaPendentes, string logVenda, string tabelaCuponsEnviados)
        {
            // p.coupon must equal the key rebuilt here exactly, with branch padded to three digits
            // and receipt to six. Branch 7, till 3, receipt 125 gives LJ007DT<data>CX3RV000125.
            // The sent table is joined on numeric receipt values, so padding does not matter
            // there.
            return "SELECT p.coupon, v.data as data FROM " + tabelaPendentes + " p " +
                   "INNER JOIN (SELECT SUM(prunit) AS prunit , SUM(quant) AS quant, SUM(total) AS total, SUM(desconto) AS desconto, " +
                   "operador, caixa, loja,DATA, hora, cupom FROM " + logVenda + " GROUP BY cupom, DATA, caixa, loja) v " +
                   "ON CONCAT('LJ', LPAD(CAST(v.loja AS UNSIGNED),3,'0'),'DT',v.data,'CX',v.caixa,'RV',LPAD(CAST(v.cupom AS UNSIGNED),6,'0')) = p.coupon " +
                   "INNER JOIN `" + tabelaCuponsEnviados + "` ce ON ce.loja = v.loja AND ce.data = v.data AND ce.caixa = v.caixa " +
                   "AND CAST(ce.cupom AS UNSIGNED) = CAST(v.cupom AS UNSIGNED) " +
                   $"WHERE p.loja = {loja}";
        }
    }
}
