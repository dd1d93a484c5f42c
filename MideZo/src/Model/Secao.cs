/*
 * Lists every section code from the st_secao table as Secao objects that carry only Id; any
 * failure is logged through TrataErroLog and rethrown to the caller.
 */
namespace MideZo.Model
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Reflection;
    using LinearMonitorCommons.Model;
    using EvneNex.DB;

    public class Secao : BaseModel
    {
        /// <summary>
        /// Returns an empty list when the table has no rows. The reader and connection are disposed
        /// before the list is returned or before the catch logs an error.
        /// </summary>
        public static List<Secao> Todas()
        {
            try
            {
                var secoes = new List<Secao>();

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader("select tab_cod from st_secao", conexao))
                {
                    while (reader.Read())
                    {
                        var secao = new Secao
                        {
                            Id = reader.GetInt32(reader.GetOrdinal("tab_cod")),
                        };
                        secoes.Add(secao);
                    }
                }

                return secoes;
            }
            catch (Exception ex)
            {
                ex.TrataErroLog(MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
