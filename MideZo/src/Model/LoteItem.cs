/*
 * Links a receivable title to a deposit batch as a row of lote_item. ItensProcessamento lists
 * pending items (status 0) whose batch deposit date is at least the configured number of days old,
 * filling only the four key fields. The Lote and ContasReceber properties then load the related
 * records on first access through Lote.Localizar and ContasReceber.Localizar.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class LoteItem : BaseModel
    {
        private Lote _lote;
        private ContasReceber _contasReceber;

        #region Propriedades

        public long ContasReceberNumero { get; set; }
        public int ContasReceberEmpresaCodigo { get; set; }
        public long LoteNumero { get; set; }
        public int LoteEmpresaCodigo { get; set; }

        #endregion

        /// <summary>
        /// The loaded record is kept after the first read. When Localizar returns null nothing is
        /// kept, so each later read queries again. Setting a value replaces the cached one without
        /// changing the key fields.
        /// </summary>
        public Lote Lote { get { return _lote ?? (_lote = MideZo.Model.Lote.Localizar(LoteNumero, LoteEmpresaCodigo)); } set { _lote = value; } }
        public ContasReceber ContasReceber { get { return _contasReceber ?? (_contasReceber = MideZo.Model.ContasReceber.Localizar(ContasReceberNumero, ContasReceberEmpresaCodigo)); } set { _contasReceber = value; } }

        #region Busca

        public static List<LoteItem> ItensProcessamento()
        {
            try
            {
                List<LoteItem> lista = new List<LoteItem>();

                // The grace period comes from parameter FIN_LOTE_CARENCIA. With 5, the cut-off is
                // the system date minus five days, and batches deposited on or before it are
                // listed.
                int carenciaDias = LinearMonitorCommons.Helper.RecuperarParametro<int>("FIN_LOTE_CARENCIA");
                string data = LinearMonitorCommons.Helper.FormataData(LinearMonitorCommons.Helper.DataSistema().AddDays(-carenciaDias), 0);

                string query = " select lote.lot_num, lote.cg6_cod, lote.lot_deposito, lote_item.fn1_num, lote_item.lot_empresa, lote_item.fn1_empresa ";
                query += " from lote inner join lote_item on lote.lot_num = lote_item.lot_num and lote.lot_empresa = lote_item.lot_empresa ";
                query += " where lote_item.status = 0";
                query += " and lote.lot_deposito <= '" + data + "'";

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        while (dr.Read())
                        {
                            // lot_deposito and cg6_cod are selected but not stored. Each item's
                            // related records are fetched later, with one query per property per
                            // item.
                            LoteItem item = new LoteItem()
                            {
                                LoteNumero = dr.GetInt32(dr.GetOrdinal("lot_num")),
                                LoteEmpresaCodigo = dr.GetInt32(dr.GetOrdinal("lot_empresa")),
                                ContasReceberNumero = dr.GetInt32(dr.GetOrdinal("fn1_num")),
                                ContasReceberEmpresaCodigo = dr.GetInt32(dr.GetOrdinal("fn1_empresa"))
                            };

                            lista.Add(item);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        #endregion
    }
}
