/*
 * Finds iDever cancellations still waiting in a pending table and loads the matching coupon from
 * the sales log. A coupon key in the table has the form LJ + three-digit store + DT + sale date +
 * CX + register + RV + coupon number. The months present in those keys decide which monthly
 * sales-log tables to search. Within them, each coupon's sales lines are summed and joined back to
 * the pending key. The coupon itself is then loaded through the injected ICupomRepository.
 */
using System;
using System.Collections.Generic;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Services;
using EvneNex.DB;

namespace ZenriVan.Repositories.iDever
{
    public class CancelamentosRepository : ICancelamentosRepository
    {
        private readonly NomesTabelaService _tabelaService;
        private readonly ICupomRepository _cupomRepository;

        public CancelamentosRepository(ICupomRepository cupomRepository)
        {
            _tabelaService = new NomesTabelaService();
            _cupomRepository = cupomRepository;
        }

        /// <summary>
        /// Months are scanned in the order the grouping query returns them. The first pending sale
        /// found at or before dataLimite is loaded, alone, through CarregarLote and returned. Null
        /// means no month had a match.
        /// </summary>
        public IEnumerable<Cupom> CarregarLoteCancelamentosPendentes(int loja, DateTime dataLimite, string fila)
        {
            var datasMesAno = BuscarDatasPendentes(loja, fila);

            foreach (var dataMesAno in datasMesAno)
            {
                var query = QueryBuscaPendentes(loja, fila, _tabelaService.TabelaLogVenda(loja, dataMesAno), dataLimite);

                using (var conexao = DBHelper.ConexaoBD())
                {
                    using (var dataReader = DBHelper.RecuperaReader(query, conexao))
                    {
                        while (dataReader.Read())
                        {
                            int cupom = Convert.ToInt32(dataReader["cupom"]);
                            var dataDB = (DateTime)dataReader["data"];
                            // The load range runs from the stored sale date to 23:59:59 of that
                            // same day.
                            var dataFim = new DateTime(dataDB.Year, dataDB.Month, dataDB.Day, 23, 59, 59);
                            int caixa = Convert.ToInt32(dataReader["caixa"]);

                            // Both ends of the coupon range are the same number, so the batch
                            // holds just this coupon from this register.
                            return _cupomRepository.CarregarLote(TipoIntegracao.IDEVER, loja, dataDB, dataFim, false, caixa, (cupom, cupom));
                        }

                        // Reached only when the month gave no row, and it moves on to the next
                        // month's table.
                        continue;
                    }
                }
            }

            return null;
        }

        private List<DateTime> BuscarDatasPendentes(int loja, string fila)
        {
            var datas = new List<DateTime>();
            var query = QueryBuscarDatasPendentes(loja, fila);

            using (var conexao = DBHelper.ConexaoBD())
            {
                using (var dataReader = DBHelper.RecuperaReader(query, conexao))
                {
                    while (dataReader.Read())
                    {
                        // mes_ano is the year-month part of the key's date. Appending "-01" turns
                        // it into the first day of that month for TabelaLogVenda.
                        var data = Convert.ToDateTime(dataReader["mes_ano"] + "-01");

                        datas.Add(data);
                    }

                    return datas;
                }
            }
        }

        private string QueryBuscarDatasPendentes(int loja, string fila)
        {
            // Cuts the text between DT and CX out of each coupon key, keeps its first two
            // dash-separated parts (year and month), and groups them so each month appears once.
            var query = "SELECT SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2) AS mes_ano FROM " + fila + " p " +
                $"where loja = {loja} GROUP BY SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2)";

            return query;
        }

        private string QueryBuscaPendentes(int loja, string tabelaPendentes, string logVenda, DateTime dataLimite)
        {
            // Rebuilds the pending key from each summed sale, padding the store to three digits
            // (store 5 becomes 005), and joins on equality. Sale date and time are combined to
            // compare against dataLimite.
            var query = $"SELECT v.loja, v.cupom, v.caixa, v.data as data FROM {tabelaPendentes} p INNER JOIN (SELECT SUM(prunit) AS prunit , SUM(quant) AS quant, SUM(total) AS total, SUM(desconto) AS desconto, operador, caixa, loja,DATA, hora, cupom FROM {logVenda} GROUP BY cupom, DATA, caixa, loja) v " +
                        $"ON CONCAT('LJ',LPAD(CAST(v.loja AS UNSIGNED),3,'0'),'DT',v.data,'CX',v.caixa,'RV',v.cupom) = p.coupon WHERE p.loja = {loja} and CAST(CONCAT(V.data, ' ', v.hora) AS DATETIME) <= '{dataLimite:yyyy-MM-dd HH:mm:ss}'";

            return query;
        }
    }
}
