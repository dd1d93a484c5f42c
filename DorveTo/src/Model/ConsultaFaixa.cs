/*
 * Hands out and tracks numbering ranges ("faixas") in cadecf_faixa for each filial and caixa.
 * ProcessarFaixa first reuses a pending status-0 range for the caixa; if none exists, it computes
 * a new range after the series' highest final, avoiding overlaps, and inserts it.
 * AtualizarStatusFaixa moves one exact range forward through the statuses 0, 1 and 2. Both build
 * SQL text and run it through BaseModel, and log failures through Util.CriarLog.
 */
using System;
using System.Runtime.Serialization;
using System.Web;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model
{
    public class ConsultaFaixa :BaseModel
    {
        /// <summary>
        /// The DataMember names set the lowercase keys used when this range is serialized.
        /// </summary>
        [DataMember(Name = "filial")]
        public int Filial { get; set; }
        [DataMember(Name = "caixa")]
        public int Caixa { get; set; }
        [DataMember(Name = "serie")]
        public int Serie { get; set; }
        [DataMember(Name = "inicio")]
        public long Inicio { get; set; }
        [DataMember(Name = "final")]
        public long Final { get; set; }

        /// <summary>
        /// With iFxReserva 0 the returned range is made the active one (status 1) and earlier
        /// active ones become 2; with iFxReserva 1 a newly created range is stored as status 0 and
        /// existing statuses are left untouched.
        /// </summary>
        public static ConsultaFaixa ProcessarFaixa(int nCaixa, int iFilial, int iFxReserva = 0)
        {
            long Inicio = 0;
            long reserva = 0;
            string Serie = "";
            long Final = 0;
            string where;
            System.Data.DataTable dt;


            try
            {

                var sql = ("select * from cadecf_faixa where filial = " +
                    iFilial + " and caixa = " + nCaixa + " and status = 0 order by final desc");
                dt = BaseModel.ExecutaQueryDT(sql);
                System.Data.DataRow row = null;
                if (dt != null && dt.Rows.Count > 0)
                {
                    // Rows are ordered by final descending, so after the loop row is the last row,
                    // the pending range with the lowest final.
                    foreach (var item in dt.Rows)
                    {
                        row = (System.Data.DataRow)item;
                    }
                    // Demoting status 1 to 2 must run before promoting 0 to 1, or the freshly
                    // promoted rows would be demoted too.
                    if (iFxReserva.Equals(0))
                    {
                        sql = "update cadecf_faixa set status = 2 where filial = " + iFilial + " and caixa = " + nCaixa + " and status = 1";
                        BaseModel.ExecutaQuery(sql);
                        sql = "update cadecf_faixa set status = 1 where filial = " + iFilial + " and caixa = " + nCaixa + " and status = 0";
                        BaseModel.ExecutaQuery(sql);
                    }

                    if (dt != null)
                    {
                        dt.Dispose();
                    }
                    return ConstruirConsulta(Convert.ToInt32(row["serie"]), nCaixa, iFilial, Convert.ToInt64(row["inicial"]), Convert.ToInt64(row["final"]));
                }

                // Only reached when the caixa has no pending range; the empresa row supplies the
                // configured reserve size.
                sql = "select nfce_serie, nfce_reserva from empresa where emp_codigo = " + iFilial;
                dt = BaseModel.ExecutaQueryDT(sql);
                if (dt != null && dt.Rows.Count > 0)
                {
                    foreach (var item in dt.Rows)
                    {
                        row = (System.Data.DataRow)item;
                    }
                    Serie = DBHelper.LerNome("cadecf_faixa", "filial = " + Convert.ToString(iFilial) +
                                                                   " and caixa = " + nCaixa +
                                                                   " order by status, serie desc limit 1", "serie", "C");
                    // With no range yet for this caixa, a new series one above the filial's
                    // highest is used.
                    if (Serie == "")
                        Serie = (Convert.ToInt32(DBHelper.LerNome("cadecf_faixa", "filial = " + iFilial,
                            "max(serie) as serie", "N", "serie")) + 1).ToString();

                    reserva = (int)row["nfce_reserva"];
                }
                if (Serie == "" || Serie == "0")
                    Serie = (Convert.ToInt32(DBHelper.LerNome("cadecf_faixa", "filial = " + iFilial,
                        "max(serie) as serie", "N", "serie")) + 1).ToString();

                // The new range starts after the highest final already issued in this series,
                // counted across all caixas of the filial.
                Inicio = Int64.Parse(DBHelper.LerNome("cadecf_faixa", "filial = " + iFilial + " and serie = " + Serie + " order by final desc limit 1", "final", "N"));
                if(Inicio.Equals(0))
                    Inicio = 1;

                if (Inicio > 0)
                {
                    Inicio++;
                    // Numbers run up to 999999999; at that limit numbering restarts at 1 in the
                    // next series.
                    if (Inicio >= 999999999)
                    {
                        Inicio = 1;
                        Serie = Convert.ToString(int.Parse(Serie) + 1);
                    }
                    // A missing reserve size is set to 4000 and saved on the empresa row, so later
                    // calls reuse it.
                    if (reserva.Equals(0))
                    {
                        reserva = 4000;
                        sql = "update empresa set nfce_reserva = " + reserva + " where emp_codigo = " + iFilial;
                        BaseModel.ExecutaQuery(sql);
                    }

                    bool faixaAdequada = false;

                    // Candidate ranges of reserva numbers are tried until one overlaps no existing
                    // range in the series; for example with reserva 4000 and Inicio 4001 the
                    // candidate is 4001 to 8000, and on any overlap the next try is 8001 to 12000.
                    do
                    {
                        faixaAdequada = false;
                        Final = Inicio + reserva - 1;
                        // Final is capped at the numbering limit, so the last range of a series
                        // can be shorter than reserva.
                        if (Final >= 999999999)
                        {
                            Final = 999999999;
                        }
                        // Verifico Primeiro se estou vazio, pois evita mais 3 SELECTS !
                        where = "filial = " + iFilial +
                                        " and caixa = " + nCaixa + " and status = 0";

                        // The code treats an id of 0 from LerNome as no matching row. The
                        // pending-range check runs first because, when it finds a row, the four
                        // overlap queries below are skipped.
                        if (Int32.Parse(DBHelper.LerNome("cadecf_faixa", where, "id", "N")).Equals(0))
                        {
                            where = "filial = " + iFilial +
                                    " and serie = '" + Serie + "' and " + Inicio + " between inicial and final";

                            // The four checks cover every way two ranges can overlap: the new
                            // start or end inside an existing range, or an existing start or end
                            // inside the new one.
                            if (Int32.Parse(DBHelper.LerNome("cadecf_faixa", where, "id", "N")).Equals(0))
                            {
                                where = "filial = " + iFilial +
                                        " and serie = '" + Serie + "' and " + Final + " between inicial and final";
                                if (Int32.Parse(DBHelper.LerNome("cadecf_faixa", where, "id", "N")).Equals(0))
                                {
                                    where = "filial = " + iFilial +
                                            " and serie = '" + Serie + "' and inicial between " + Inicio + " and " + Final;
                                    if (Int32.Parse(DBHelper.LerNome("cadecf_faixa", where, "id", "N")).Equals(0))
                                    {
                                        where = "filial = " + iFilial +
                                                " and serie = '" + Serie + "' and final between " + Inicio + " and " + Final;
                                        if (Int32.Parse(DBHelper.LerNome("cadecf_faixa", where, "id", "N")).Equals(0))
                                        {
                                            faixaAdequada = true;
                                        }
                                    }
                                }
                            }
                        }

                        if (!faixaAdequada)
                        {
                            Inicio += reserva;

                            if (Inicio >= 999999999)
                            {
                                Inicio = 1;
                                Serie = Convert.ToString(int.Parse(Serie) + 1);
                            }
                        }
                    } while (!faixaAdequada);

                    if (faixaAdequada)
                    {
                        // The series actually used, which may have advanced on wraparound, is
                        // written back to the empresa row.
                        BaseModel.ExecutaQuery("update empresa set nfce_serie = '" + Serie + "' where emp_codigo = " + iFilial);

                        sql = "insert into cadecf_faixa(filial,serie,caixa,inicial,final,status) values (" + iFilial + ",";
                        sql = sql + "'" + Serie + "'," + nCaixa + "," + Inicio + "," + Final;
                        // Before the new range is inserted as active, any currently active range
                        // for the caixa is demoted to status 2.
                        if (iFxReserva.Equals(1))
                            sql += ",0)";
                        else
                        {
                            sql += ",1)";
                            BaseModel.ExecutaQuery("update cadecf_faixa set status = 2 where filial = " + iFilial + " and caixa = " + nCaixa + " and status = 1");
                        }

                        BaseModel.ExecutaQuery(sql);

                        if (dt != null)
                        {
                            dt.Dispose();
                        }
                        return ConstruirConsulta(Convert.ToInt32(Serie), nCaixa, iFilial,Inicio, Final);
                    }
                    else
                    {
                        if (dt != null)
                        {
                            dt.Dispose();
                        }
                        return null;
                    }
                }
                else
                {
                    if (dt != null)
                    {
                        dt.Dispose();
                    }
                    // Reached only when the computed start is not positive.
                    return null;
                }


            }
            catch (Exception ex)
            {
                // The error is logged and rethrown, so callers still see the failure.
                Util.CriarLog("ProcessarFaixa - Erro: " + ex.Message + " / " + ex.StackTrace, "ConsultaFaixa", "ProcessarFaxia");
                throw;
            }
        }

        /// <summary>
        /// status is case-insensitive: "S" moves a matching range from 0 to 1 and "N" from 1 to 2,
        /// matching all of filial, caixa, serie, inicial and final.
        /// </summary>
        public static bool AtualizarStatusFaixa(int caixa, int filial, string serie, long inicial, long final, string status)
        {
            try
            {
                // Any other status returns false without touching the database; a null status
                // throws inside the try and also ends as false after logging.
                if (!status.ToUpper().Equals("S") && !status.ToUpper().Equals("N"))
                    return false;

                // Single quotes in serie are doubled so it stays inside its SQL string literal,
                // and a null serie becomes an empty one.
                var wh = string.Format(" where filial = {0} and caixa = {1} and serie = '{2}' and inicial = {3} and final = {4}", filial, caixa, (serie ?? "").Replace("'", "''"), inicial, final);


                if(status.ToUpper().Equals("S"))
                {
                    // Faixa em uso .. atualiza para status 1
                    wh = "update cadecf_faixa set status = 1 "
                            + wh + "  and status = 0";
                }
                else if (status.ToUpper().Equals("N"))
                {
                    wh = "update cadecf_faixa set status = 2 "
                             + wh + "  and status = 1";
                }
                BaseModel.ExecutaQuery(wh);

                // true means the update ran, even if no row matched.
                return true;
            }
            catch (Exception ex)
            {
                Util.CriarLog("AtualizarStatusFaixa - Erro: " + ex.Message + " / " + ex.StackTrace, "ConsultaFaixa", "AtualizarStatusFaixa");
                return false;
            }
        }

        private static ConsultaFaixa ConstruirConsulta(int Serie, int caixa, int filial, long Inicio, long Final)
        {
            return new ConsultaFaixa
            {
                Serie = Serie,
                Inicio = Inicio,
                Final = Final,
                Caixa = caixa,
                Filial = filial
            };
        }
    }
}
