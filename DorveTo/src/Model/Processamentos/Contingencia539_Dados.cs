/*
 * Turns the rows of a caller-supplied query into Contingencia539_Dados records describing
 * processed files, each tied to the monthly table derived from its date. LocalizarPorQuery opens a
 * connection on BancoConexao.Geral, runs the query and passes the reader to RetornarNumeracao,
 * which builds one item per row. Mapping errors are logged rather than thrown, so the caller
 * receives whatever items were built before the failure.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Classe que contém métodos para retornar os últimos arquivos processados com o 539 em duplicidade.
    /// Retorna os dados da tabela wslinearMMYY_arqs.
    /// </summary>
    public class Contingencia539_Dados : BaseModel
    {
        [DataMember(Name = "id")]
        public double id { get; set; }
        [DataMember(Name = "loja")]
        public int loja { get; set; }
        [DataMember(Name = "caixa")]
        public int caixa { get; set; }
        [DataMember(Name = "serieAnterior")]
        public int serieAnterior { get; set; }
        [DataMember(Name = "serieNova")]
        public int serieNova { get; set; }
        [DataMember(Name = "numeroNFCeAnterior")]
        public long numeroNFCeAnterior { get; set; }
        [DataMember(Name = "numeroNFCeNova")]
        public long numeroNFCeNova { get; set; }
        [DataMember(Name = "rv")]
        public long rv { get; set; }
        [DataMember(Name = "data")]
        public string data { get; set; }
        [DataMember(Name = "chaveNFeAnterior")]
        public string chaveNFeAnterior { get; set; }
        [DataMember(Name = "chaveNFeNova")]
        public string chaveNFeNova { get; set; }
        [DataMember(Name = "tipo_arq")]
        public int tipo_arq { get; set; }
        [DataMember(Name = "qtdRegs")]
        public int qtdRegs { get; set; }
        [DataMember(Name = "WsCstat")]
        public int WsCstat { get; set; }

        /// <summary>
        /// The key field is id, and it is marked as not auto-incremented, so its value comes from
        /// the row that was read.
        /// </summary>
        public Contingencia539_Dados()
        {
            this.NomeCampoId = "id";
            this.IdAutoIncrement = false;

        }

        /// <summary>
        /// The reader and the connection are disposed once mapping ends. Errors from opening the
        /// connection or running the query reach the caller.
        /// </summary>
        public static List<Contingencia539_Dados> LocalizarPorQuery(String query)
        {
            List<Contingencia539_Dados> retorno = new List<Contingencia539_Dados>();

            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.Geral))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        retorno = RetornarNumeracao(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return retorno;
        }

        private static List<Contingencia539_Dados> RetornarNumeracao(IDataReader reader)
        {

            List<Contingencia539_Dados> retorno = new List<Contingencia539_Dados>();

            try
            {
                while (reader.Read())
                {
                    Contingencia539_Dados item = new Contingencia539_Dados();

                    // Only the earlier series, number and key are read, so serieNova,
                    // numeroNFCeNova and chaveNFeNova keep their default values. Columns are found
                    // by name, so the query must return every column used here.
                    item.id = reader.GetDouble(reader.GetOrdinal("id"));
                    item.loja = reader.GetInt32(reader.GetOrdinal("loja"));
                    item.caixa = reader.GetInt32(reader.GetOrdinal("caixa"));
                    item.serieAnterior = reader.GetInt32(reader.GetOrdinal("serie"));
                    item.numeroNFCeAnterior = reader.GetInt64(reader.GetOrdinal("num_nfce"));
                    item.rv = reader.GetInt64(reader.GetOrdinal("rv"));
                    item.data = reader.GetString(reader.GetOrdinal("data"));
                    item.chaveNFeAnterior = reader.GetString(reader.GetOrdinal("chaveNFe"));
                    item.tipo_arq = reader.GetInt32(reader.GetOrdinal("tipo_arq"));
                    item.WsCstat = reader.GetInt32(reader.GetOrdinal("wscstat"));

                    // When data parses as a date, its month and two-digit year build the table
                    // name: month 07 of a year ending in 25 gives wslinear0725_arqs. Otherwise
                    // NomeTabela is left unchanged.
                    if (Util.IsDate(item.data))
                    {
                        item.NomeTabela = "wslinear" + Convert.ToDateTime(item.data).ToString("MMyy") + "_arqs";
                    }
                    item.qtdRegs = reader.GetInt32(reader.GetOrdinal("nRegistrosWSArqs"));

                    // Passes the reader, still on the current row, to the base model after the
                    // typed fields are filled.
                    item.AlimentaValoresCorrentes(reader);

                    retorno.Add(item);
                }
            }
            catch (Exception ex)
            {
                // A failure on any row, such as a missing column or a null value, stops reading.
                // Items added before it are still returned.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return retorno;
        }
    }
}
