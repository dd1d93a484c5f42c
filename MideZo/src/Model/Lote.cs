/*
 * Reads a deposit batch from table lote by batch number and company, keeping its number, company,
 * deposit date and bank code. LoteItem loads it on demand.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Data;
using System.Reflection;
using EvneNex.DB;

namespace MideZo.Model
{
    public class Lote : BaseModel
    {
        #region Propriedades

        public long Numero { get; set; }
        public DateTime DataDeposito { get; set; }
        public int EmpresaCodigo { get; set; }
        public int BancoCodigo { get; set; }

        #endregion
              
        #region Busca

        /// <summary>
        /// Returns the first matching row, or null when there is none. The query also selects
        /// lot_data, lot_total, lot_status and lot_portador, which are not mapped to properties
        /// here.
        /// </summary>
        public static Lote Localizar(long numero, int empresaCodigo)
        {
            try
            {
                string query = " select lot_num,lot_empresa,lot_data,lot_deposito,cg6_cod,lot_total,lot_status,lot_portador from lote ";
                query += string.Format("where lot_num = {0} and lot_empresa = {1}", numero, empresaCodigo);

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        if (dr.Read())
                        {
                            Lote lote = new Lote()
                            {
                                Numero = dr.GetInt32(dr.GetOrdinal("lot_num")),
                                EmpresaCodigo = dr.GetInt16(dr.GetOrdinal("lot_empresa")),
                                DataDeposito = dr.GetDateTime(dr.GetOrdinal("lot_deposito")),
                                BancoCodigo = dr.GetInt16(dr.GetOrdinal("cg6_cod"))
                            };

                            lote.AlimentaValoresCorrentes(dr);
                            return lote;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are logged with the method and rethrown, so a null result means only that
                // no batch matched.
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return null;
        }

        #endregion
    }
}
