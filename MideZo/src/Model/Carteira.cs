/*
 * Reads wallet rows from carteiras and moves their last-closing date forward.
 * ParaFechamentoAutomatico selects the wallets with tipovencimento = 9 through PopularObjeto,
 * which maps each row into an instance. AtualizaUltimoFechamento then updates one wallet's column
 * when its period has passed.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using EvneNex.DB;

namespace MideZo.Model
{
    public class Carteira : BaseModel
    {
        public long Codigo { get; set; }
        public DateTime? DataUltimoFechamento { get; set; }
        public int Meses { get; set; }

        /// <summary>
        /// The period is Meses * 7 days. For example, with Meses = 2 and a last closing 20 days
        /// before the system date, 14 days have passed, so the column moves forward 14 days. It
        /// moves only one period per call, and only the database column changes;
        /// DataUltimoFechamento in memory keeps its old value.
        /// </summary>
        public void AtualizaUltimoFechamento()
        {
            if (DataUltimoFechamento.HasValue &&
                DataUltimoFechamento.Value.AddDays(Meses * 7) < Helper.DataSistema())
            {
                ExecutaQuery(string.Format("update carteiras set "
                    + "ultimofechamento = '{0}' where codigo = {1}",
                    Helper.FormataData(DataUltimoFechamento.Value.AddDays(Meses * 7), 0), Codigo));
            }
        }

        public static List<Carteira> ParaFechamentoAutomatico()
        {
            // The filter text is added to the WHERE clause unchanged.
            return PopularObjeto("tipovencimento = 9 ");
        }

        static List<Carteira> PopularObjeto(string filtro)
        {
            List<Carteira> listaCarteiras = new List<Carteira>();
            Carteira carteira = null;

            try
            {
                string query = "select ultimofechamento, codigo, meses from carteiras "
                    + "where " + filtro;

                using (System.Data.IDbConnection conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                using (System.Data.IDataReader dr = DBHelper.RecuperaReader(query, conn))
                {
                    while (dr.Read())
                    {
                        carteira = new Carteira();
                        // Id and Codigo are both filled from codigo.
                        carteira.Id = dr.GetInt32(dr.GetOrdinal("codigo"));
                        carteira.Codigo = dr.GetInt32(dr.GetOrdinal("codigo"));
                        carteira.Meses = dr.GetInt32(dr.GetOrdinal("meses"));
                        // The last-closing value can be empty, and AtualizaUltimoFechamento then
                        // does nothing.
                        carteira.DataUltimoFechamento = DBHelper.RecuperaCampoReader(dr, "ultimofechamento");
                        carteira.AlimentaValoresCorrentes(dr);

                        listaCarteiras.Add(carteira);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return listaCarteiras;
        }
    }
}
