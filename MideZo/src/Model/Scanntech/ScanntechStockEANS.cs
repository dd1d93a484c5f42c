/*
 * Reads the active barcodes of one product from es1a over a connection that the caller opens and
 * keeps. The reader is disposed here, but the connection is not. The product code is inserted
 * unquoted, so it must be numeric text. A product with no active barcode yields an empty list, and
 * errors are logged and rethrown.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;

namespace MideZo.Model.Scanntech
{
    public class ScanntechStockEANS
    {
        public static List<string> BuscaEANS(string codigoProduto, IDbConnection conexao_)
        {
            var eans = new List<string>();
            try
            {
                var sql = $@"select es1_codbarra from es1a where es1_cod = {codigoProduto} and es1a_ativo = 1";
                using (var reader = DBHelper.RecuperaReader(sql, conexao_))
                {
                    while (reader.Read())
                        eans.Add(reader.GetString(reader.GetOrdinal("es1_codbarra")));
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return eans;
        }
    }
}
