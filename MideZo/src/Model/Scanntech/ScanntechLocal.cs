/*
 * Lists the active locations configured in scanntech_locais, pairing each branch code with its
 * remote location code. Ativos opens its own connection, returns a new list that is empty when no
 * row qualifies, and lets any error reach the caller.
 */
using EvneNex.DB;
using System;
using System.Collections.Generic;

namespace MideZo.Model.Scanntech
{
    public class ScanntechLocal
    {
        public int EmpresaCodigo { get; set; }
        public int CodigoLocalScanntech { get; set; }

        public static List<ScanntechLocal> Ativos()
        {
            List<ScanntechLocal> locais = new List<ScanntechLocal>();

            try
            {
                string sqlLocal = "select emp_codigo,codigo_local_scanntech from scanntech_locais  ";
                // Rows whose location code is null or whose ativo is anything but 1 are left out;
                // ReenviarVendas throws when this yields no rows.
                sqlLocal += " where not codigo_local_scanntech is null and ativo = 1";

                using (var connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(sqlLocal, connection))
                    {
                        if (DBHelper.HasRow(reader))
                        {
                            while (reader.Read())
                            {
                                // One object per row, in whatever order the database returns them,
                                // since the query has no order by.
                                var scanntech = new ScanntechLocal()
                                {
                                    EmpresaCodigo = DBHelper.RecuperaCampoReader(reader, "emp_codigo"),
                                    CodigoLocalScanntech = DBHelper.RecuperaCampoReader(reader, "codigo_local_scanntech")
                                };
                                locais.Add(scanntech);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return locais;
        }
    }
}
