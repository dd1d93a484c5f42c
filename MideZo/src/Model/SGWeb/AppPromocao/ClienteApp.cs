/*
 * Keeps one row per CPF in clientes_epromo up to date. Importar looks the CPF up first. When a row
 * exists, it copies that row's id and data_referencia into the instance and hands the reader to
 * AlimentaValoresCorrentes. Gravar then rebuilds the field list from CPF and DataReferencia and
 * passes it to the inherited Salvar. UltimaDataReferencia reads the greatest data_referencia in
 * the table, so a caller can tell from which date to import.
 */
using System;
using System.Data;
using System.Linq;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.AppPromocao
{
    public class ClienteApp : BaseModel
    {
        #region Propriedades

        public string CPF { get; set; }

        public DateTime DataReferencia { get; set; }

        #endregion

        #region Metodos Construtores
        public ClienteApp() : base()
        {
            // Table name, key column and auto-increment flag are set here for the inherited
            // persistence members such as Salvar; the id is generated by the database.
            this.NomeTabela = "clientes_epromo";
            this.NomeCampoId = "id";
            this.IdAutoIncrement = true;
        }

        #endregion Metodos Construtores 

        #region Metodos Publicos

        public void Importar()
        {
            try
            {
                using (IDbConnection cx = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    // Backslashes and single quotes are doubled so the CPF fits inside the quoted
                    // SQL literal, e.g. O'x becomes O''x; a null CPF is searched as an empty
                    // string.
                    string cpfSql = (this.CPF ?? string.Empty).Replace("\\", "\\\\").Replace("'", "''");
                    using (IDataReader dr = DBHelper.RecuperaReader("select id,cpf,data_referencia  from clientes_epromo where cpf = '" + cpfSql + "'", cx, -1, CommandBehavior.Default))
                    {
                        if (dr.Read())
                        {
                            this.Id = dr.GetInt32(dr.GetOrdinal("id"));

                            int dataReferenciaOrdinal = dr.GetOrdinal("data_referencia");
                            // When the stored date is present it replaces whatever DataReferencia
                            // the caller set, so Gravar writes the stored date back; a NULL column
                            // keeps the caller's value.
                            if (!dr.IsDBNull(dataReferenciaOrdinal))
                            {
                                DataReferencia = dr.GetDateTime(dataReferenciaOrdinal);
                            }

                            AlimentaValoresCorrentes(dr);
                        }
                    }
                }

                // Runs whether or not a row was found; with no match, Id keeps the value it had
                // before the call.
                Gravar();
            }
            catch
            {
                throw;
            }
        }

        public void Gravar()
        {
            // Cleared first so that calling Gravar again does not add cpf and data_referencia a
            // second time.
            campos.Clear();

            campos.Add(new Campo() { Nome = "cpf", Valor = CPF, TipoDado = "String" });
            campos.Add(new Campo() { Nome = "data_referencia", Valor = DataReferencia, TipoDado = "DateTime" });
            Salvar(this);
        }

        /// <summary>
        /// Recupera a última data de referencia de importação de eclub
        /// </summary>
        public static DateTimeOffset UltimaDataReferencia()
        {
            using (IDbConnection cx = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                using (IDataReader dr = DBHelper.RecuperaReader("select max(data_referencia) as data_referencia from clientes_epromo", cx, -1, CommandBehavior.Default))
                {
                    if (dr.Read())
                    {
                        int dataReferenciaOrdinal = dr.GetOrdinal("data_referencia");
                        // MAX over an empty table yields one row holding NULL, which maps to
                        // DateTimeOffset.MinValue; a stored value is converted implicitly from
                        // DateTime, taking the local offset unless its Kind is Utc.
                        return dr.IsDBNull(dataReferenciaOrdinal) ? DateTimeOffset.MinValue : dr.GetDateTime(dataReferenciaOrdinal);
                    }

                    return DateTimeOffset.MinValue;
                }
            }
        }

        #endregion Metodos Publicos

    }
}
