/*
 * Lists the branches that have integration id 20 enabled in integracao, in ascending branch order.
 * Each branch is returned as a SmartTEFFiliais object that holds only its number.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvneNex.DB;

namespace MideZo.Model.POSControle
{
    public class SmartTEFFiliais
    {
        public int Filial { get; set; }        

        /// <summary>
        /// Returns an empty list when no row matches, and exceptions from the query reach the
        /// caller. The filial column is read with GetInt16, so the driver must return it as a
        /// 16-bit integer.
        /// </summary>
        public static List<SmartTEFFiliais> Ativos(IDbConnection conexao_)
        {
            List<SmartTEFFiliais> lstFiliais = new List<SmartTEFFiliais>();

            try
            {
                using (IDataReader readerFiliais =
                    DBHelper.RecuperaReader("select filial from integracao where habilitado = 1 and id_integracao = 20 order by filial", conexao_, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(readerFiliais))
                    {
                        while (readerFiliais.Read())
                        {
                            SmartTEFFiliais smartTefFiliais = new SmartTEFFiliais()
                            {
                                Filial = readerFiliais.GetInt16(readerFiliais.GetOrdinal("filial")),
                            };

                            lstFiliais.Add(smartTefFiliais);
                        }
                    }

                }
            }
            catch (Exception)
            {
                throw;
            }

            return lstFiliais;
        }
    }


}
