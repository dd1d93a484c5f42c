/*
 * Loads a store's pending cancellation coupons from a queue table, one monthly sale log at a time.
 * The month list comes from the date embedded in each coupon string, and NomesTabelaService gives
 * each month's log table name. A coupon is returned only when it matches a sale in that log no
 * later than the given limit. Each month opens its own connection and reader.
 */
using EvneNex.DB;
using ZenriVan.Interfaces.CresceVendas;
using ZenriVan.Models;
using ZenriVan.Services;
using System;
using System.Collections.Generic;

namespace ZenriVan.Repositories.CresceVendas
{
    public class CancelamentosRepository : ICancelamentosRepository
    {
        private readonly NomesTabelaService _tabelaService;

        public CancelamentosRepository()
        {
            _tabelaService = new NomesTabelaService();
        }

        public List<CupomCancelamento> CarregarLotePendentes(int loja, DateTime dataLimite, string fila)
        {
            var cuponsRemover = new List<CupomCancelamento>();
            // Months are read first because each month's sales live in a separate log table.
            var datas = BuscarDatasPendentes(loja, fila);
            foreach (var data in datas)
            {
                var query = QueryBuscaPendentes(loja, fila, _tabelaService.TabelaLogVenda(loja, data), dataLimite);
                using (var conexao = DBHelper.ConexaoBD())
                using (var reader = DBHelper.RecuperaReader(query, conexao))
                {
                    while (reader.Read())
                    {
                        cuponsRemover.Add(new CupomCancelamento()
                        {
                            Coupon = reader["coupon"].ToString(),
                            DataHora = (DateTime)reader["data"]
                        });
                    }
                }
            }
            return cuponsRemover;
        }
        private List<DateTime> BuscarDatasPendentes(int loja, string fila)
        {
            var datas = new List<DateTime>();
            var query = QueryBuscarDatasPendentes(loja, fila);
            using (var conexao = DBHelper.ConexaoBD())
            using (var reader = DBHelper.RecuperaReader(query, conexao))
            {
                while (reader.Read())
                {
                    // mes_ano holds only year and month, so "-01" is appended to turn it into the
                    // first day of that month.
                    var dt = Convert.ToDateTime(reader["mes_ano"].ToString() + "-01");
                    datas.Add(dt);
                }
            }
            return datas;
        }
        private string QueryBuscarDatasPendentes(int loja, string fila)
        {
            // Takes the text after the last "DT" in the coupon, cuts it at the first "CX", and
            // keeps up to its first two '-' separated parts, the year and month.
            const string comandoExterno = "SELECT SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2) AS mes_ano";

            return string.Concat(comandoExterno, $@" FROM {fila} p " +
                $"where loja = {loja} GROUP BY SUBSTRING_INDEX(SUBSTRING_INDEX(SUBSTRING_INDEX(p.coupon, 'DT', -1), 'CX', 1), '-',2)");

        }
        private string QueryBuscaPendentes(int loja, string tabelaPendentes, string logVenda, DateTime dataLimite)
        {
            // Rebuilds each sale's coupon key from the grouped log rows, padding the store to
            // three digits (store 7 gives "LJ007"), and keeps pending coupons whose key matches
            // and whose sale date plus time is at or before dataLimite.
            return $"SELECT p.coupon, v.data as data FROM {tabelaPendentes} p INNER JOIN" +
                   $" (SELECT SUM(prunit) AS prunit , SUM(quant) AS quant, SUM(total) AS total, SUM(desconto) AS desconto, operador, caixa, loja," +
                   $"DATA, hora, cupom FROM {logVenda} GROUP BY cupom, DATA, caixa, loja) " +
                   "v ON CONCAT('LJ',LPAD(CAST(v.loja AS UNSIGNED),3,'0'),'DT',v.data,'CX',v.caixa,'RV',v.cupom) = p.coupon" +
                  $" WHERE p.loja = {loja} and CAST(CONCAT(V.data, ' ', v.hora) AS DATETIME) <= '{dataLimite:yyyy-MM-dd HH:mm:ss}'";

        }
    }
}
