/*
 * Loads the active registers of one branch from the cadecf table, and defines a plain register
 * shape with code, series and store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EvneNex.DB;

namespace EvneNex.Entities.Cadastros
{
    public class CadEcf
    {
        public int Caixa { get; set; }
        public Int16 Filial { get; set; }

        
        public static List<CadEcf> Buscar(int filial)
        {
            var list = new List<CadEcf>();

            // Only rows whose ecf_cessado is 0 are kept, ordered by register. A branch with no
            // such rows gives an empty list, not null.
            string cSQL = string.Format("select caixa, filial from cadecf where filial = {0} and ecf_cessado = 0 order by caixa", filial);

            using (var dB_con = EvneNex.DB.DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var iDataReader = DBHelper.RecuperaReader(cSQL, dB_con))
            {
                while (iDataReader.Read())
                {
                    // The caixa column goes through its string form, so any numeric type converts.
                    // The filial column is unboxed straight to Int16, so it must come back as a
                    // 16-bit integer or the cast throws.
                    list.Add(new CadEcf() { Caixa = Convert.ToInt32(iDataReader["caixa"].ToString()), Filial = (Int16)iDataReader["filial"] });
                }
            }

            return list;
        }
    }

    public class Caixa
    {
        public int Codigo { get; set; }
        public int Serie { get; set; }
        public int Loja { get; set; }
    }
}
