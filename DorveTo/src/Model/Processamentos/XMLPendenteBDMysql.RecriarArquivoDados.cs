/*
 * Reads rows from the MySQL auxiliary database into RecriarArquivo_Dados objects.
 * LocalizarPorQuery opens the connection, runs the caller's query and hands the reader to
 * RetornarNumeracao, which maps each row and derives the object's table name from the row's date.
 * Failures in opening or executing are rethrown. Failures while mapping go to
 * DBHelper.TrataErroLog, and the rows read so far are still returned.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Text;
using EvneNex.DB;
using CydeRo.Entities;
using EvneNex.Model;
using System.Web.Http;
using TaltaBex;
using LinearEstruturaXML;
using Newtonsoft.Json;

namespace DorveTo.Model.Processamentos
{
    public static partial class XMLPendenteBDMysql
    {
    }

    /// <summary>
    /// Each property mirrors one result column. The constructor and the mapper also fill the
    /// inherited NomeCampoId, IdAutoIncrement and NomeTabela.
    /// </summary>
    public class RecriarArquivo_Dados : BaseModel
    {

        [System.Runtime.Serialization.DataMemberAttribute(Name = "id")]
        public Int64 id
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "loja")]
        public Int32 loja
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "caixa")]
        public Int32 caixa
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "serie")]
        public Int32 serie
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "numeroNFCe")]
        public Int64 numeroNFCe
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "rv")]
        public Int64 rv
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "data")]
        public DateTime data
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "tipo_recriar")]
        public Int32 tipo_recriar
        { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "status")]
        public Int32 status
        { get; set; } = 0;

        [System.Runtime.Serialization.DataMemberAttribute(Name = "situacao")]
        public String situacao { get; set; }

        [System.Runtime.Serialization.DataMemberAttribute(Name = "pdv_logs_procs")]
        public String pdv_logs_procs { get; set; }

        public RecriarArquivo_Dados()
        {
            // With id as the key and auto-increment off, the id value has to come from the data
            // rather than be generated on insert.
            this.NomeCampoId = "id";
            this.IdAutoIncrement = false;
        }

        /// <summary>
        /// The query text is run as given. It must return the columns id, loja, caixa, serie,
        /// num_nfce, rv, data, tipoproc and pdv_logs_procs, or the mapper fails on the missing one.
        /// </summary>
        public static List<RecriarArquivo_Dados> LocalizarPorQuery(String query)
        {
            try
            {
                List<RecriarArquivo_Dados> lista = new List<RecriarArquivo_Dados>();
                using (IDbConnection con = DBHelper.ConexaoBD(BancoConexao.MySQLBancosAux))
                {
                    // The nested using blocks dispose the reader before the connection that serves
                    // it.
                    using (IDataReader reader = DBHelper.RecuperaReader(query, con, -1, CommandBehavior.Default))
                    {
                        lista = RetornarNumeracao(reader);
                    }
                }
                return lista;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private static List<RecriarArquivo_Dados> RetornarNumeracao(IDataReader reader)
        {
            // The list is created outside the try so the rows mapped before a failure can still be
            // returned.
            List<RecriarArquivo_Dados> listaRetorno = new List<RecriarArquivo_Dados>();

            try
            {
                while (reader.Read())
                {
                    RecriarArquivo_Dados recriarArquivo = new RecriarArquivo_Dados();
                    recriarArquivo.id = reader.GetInt64(reader.GetOrdinal("id"));
                    recriarArquivo.loja = reader.GetInt32(reader.GetOrdinal("loja"));
                    recriarArquivo.caixa = reader.GetInt32(reader.GetOrdinal("caixa"));
                    recriarArquivo.serie = reader.GetInt32(reader.GetOrdinal("serie"));
                    // The column names differ from the property names here: num_nfce fills
                    // numeroNFCe, and further down tipoproc fills tipo_recriar.
                    recriarArquivo.numeroNFCe = reader.GetInt64(reader.GetOrdinal("num_nfce"));
                    recriarArquivo.rv = reader.GetInt64(reader.GetOrdinal("rv"));
                    // When data is NULL, the property keeps the DateTime default and NomeTabela is
                    // not set by this method.
                    if (!reader.IsDBNull(reader.GetOrdinal("data")))
                    {
                        recriarArquivo.data = reader.GetDateTime(reader.GetOrdinal("data"));
                        // The "MMyy" format gives the two-digit month and then the last two year
                        // digits, so month 07 of a year ending in 25 gives "wslinear0725_arqs".
                        recriarArquivo.NomeTabela = "wslinear" + recriarArquivo.data.ToString("MMyy") + "_arqs";
                    }
                    recriarArquivo.tipo_recriar = reader.GetInt32(reader.GetOrdinal("tipoproc"));
                    recriarArquivo.situacao = "";
                    // GetString on a NULL value throws, which ends the loop through the catch
                    // below.
                    recriarArquivo.pdv_logs_procs = reader.GetString(reader.GetOrdinal("pdv_logs_procs"));

                    // This is called once per row, after the fields are set, while the reader is
                    // still on that row.
                    recriarArquivo.AlimentaValoresCorrentes(reader);

                    listaRetorno.Add(recriarArquivo);
                }

            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so callers of LocalizarPorQuery get a possibly
                // shortened list with no error.
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod(), null);
            }

            return listaRetorno;

        }

    }
}
