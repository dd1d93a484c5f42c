/*
 * Reads and updates the license rows of table control in the repositorio database. LicencaSistema
 * builds one object for each row whose mydate, mycontrol and mytable are all non-empty. For each
 * row it decrypts the license status and fills expiry, CNPJ and system type from myControl.
 * GravarNovaLicenca writes a new myControl, an encrypted status and a user-based number back to
 * the row named by MyTable.
 */
using System;
using System.Data;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using System.Collections.Generic;

namespace MideZo.Core.Model
{
    /// <summary>
    /// One row of the control table in the BeltaroOS database. Cnpj, DataExpiracao and TipoSistema
    /// are derived from MyControl by BeltaroOSLicenca.
    /// </summary>
    class MysqlControl
    {
        public string MyDate { get; set; }
        public string MyControl { get; set; }
        public string MyTable { get; set; }
        public string Cnpj { get; set; }
        public string License { get; set; }
        public DateTime DataExpiracao { get; set; }
        public byte TipoSistema { get; set; }

        /// <summary>
        /// The name of the status, not its number, is what gets encrypted and stored in the license
        /// column.
        /// </summary>
        public enum StatusLincesaUso
        {
            Disponivel = 0,
            Indisponivel = 1,
        }
            
        /// <summary>
        /// Updates the row whose myTable equals this instance's MyTable, so MyTable must be set.
        /// The user count is read from the store database while the BeltaroOS connection is still
        /// open.
        /// </summary>
        public bool GravarNovaLicenca(BeltaroOSLicenca beltaroOSLicenca, StatusLincesaUso statusLincesaUso)
        {
            try
            {
                using (IDbConnection connBeltaroOS = DBHelper.ConexaoBD(BancoConexao.repositorio))
                {
                    // The license column receives the encrypted enum name, for example the
                    // encrypted text of Disponivel. mynum receives the value from
                    // QuantidadeUsuarios.
                    string Sql = string.Format("update control set myControl = '{0}', license = '{1}', mynum = {2}",
                        EscapaSql(beltaroOSLicenca.Licenca), EscapaSql(CriptografiaHelper.Criptografar(statusLincesaUso.ToString())), QuantidadeUsuarios());

                    Sql += string.Format(" where myTable = '{0}' ", EscapaSql(MyTable));

                    return BaseModel.ExecutaQuery(Sql, connBeltaroOS);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static string EscapaSql(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Allows fifty for each user counted in table usuario, so 3 users give 150. Zero users, or
        /// no row at all, give 20.
        /// </summary>
        private int QuantidadeUsuarios()
        {
            try
            {
                string Sql = string.Concat("select count(us_cod) from usuario");

                using (IDbConnection connBeltaro = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader readerBeltaro = DBHelper.RecuperaReader(Sql, connBeltaro))
                    {
                        if (readerBeltaro.Read())
                        {
                            var val = readerBeltaro.GetInt32(0);
                            return ((val > 0) ? val * 50 : 20);
                        }
                        return 20;
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        public static List<MysqlControl> LicencaSistema()
        {
            List<MysqlControl> ListMysqlControl = new List<MysqlControl>();
            try
            {
                // Sets pt-BR as the culture of the calling thread, and that culture stays in
                // effect after this method returns.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
                string Sql = @"select * from control WHERE mydate <> '' AND mycontrol <> '' AND mytable <>'' ";


                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.repositorio))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(Sql, conn))
                    {
                        while (reader.Read())
                        {
                            MysqlControl MysqlControl = new MysqlControl();
                            MysqlControl.MyControl = reader.GetString(reader.GetOrdinal("myControl"));
                            MysqlControl.MyTable = reader.GetString(reader.GetOrdinal("myTable"));                            
                            MysqlControl.MyDate = reader.GetString(reader.GetOrdinal("myDate"));

                            // A NULL license column counts as the encrypted name Disponivel, so
                            // after decryption such rows read as Disponivel.
                            var Licenca = CriptografiaHelper.Criptografar(MysqlControl.StatusLincesaUso.Disponivel.ToString());
                            if(!reader.IsDBNull(reader.GetOrdinal("license")))
                                Licenca = reader.GetString(reader.GetOrdinal("license"));                                
                                
                            MysqlControl.License = CriptografiaHelper.Descriptografar(Licenca);
                            MysqlControl.DataExpiracao = BeltaroOSLicenca.RecuperarDataExpiracao(MysqlControl.MyControl);
                            MysqlControl.Cnpj = BeltaroOSLicenca.RecuperarCNPJ(MysqlControl.MyControl);
                            MysqlControl.TipoSistema = BeltaroOSLicenca.RecuperarTipoSistema(MysqlControl.MyControl);
                            ListMysqlControl.Add(MysqlControl);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return ListMysqlControl;
        }
    }
}
