using System;
using System.Data.SQLite;
using System.IO;

namespace GalvaLia.Data.Data.DataBasePDV
{
    /// <summary>
    /// SQLite databases of the register (PDV), kept as files in the program's folder: plu.db3
    /// (registers, integrations) and cfe.db3 (fiscal and token data).
    /// </summary>
    public static class DBHelper
    {
        public const string Plu = "plu.db3";
        public const string Cfe = "cfe.db3";

        /// <summary>
        /// Opens the database file of that name in the program's folder; the caller disposes it.
        /// </summary>
        public static SQLiteConnection ConexaoBD(string arquivo)
        {
            var conexao = new SQLiteConnection("Data Source=" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo) + ";Version=3;");
            conexao.Open();
            conexao.BindFunction(new SQLiteFunctionAttribute("curdate", 0, FunctionType.Scalar), new CurDate());
            return conexao;
        }

        /// <summary>
        /// curdate() of the queries shared with the MySQL side: today as yyyy-MM-dd, which compares
        /// as text with the stored yyyy-MM-dd HH:mm:ss dates.
        /// </summary>
        private class CurDate : SQLiteFunction
        {
            public override object Invoke(object[] args) => DateTime.Today.ToString("yyyy-MM-dd");
        }

        /// <summary>
        /// Reads one field of plu.db3 (first row of the criterion). An empty result gives "0" for
        /// the numeric type "N" and "" otherwise.
        /// </summary>
        public static string LerNomePlu(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", string sApelido = "", string sOrdem = "")
        {
            string query = "select " + sCampoRetorno + (string.IsNullOrEmpty(sApelido) ? "" : " as " + sApelido) + " from " + sNomeTabela
                + (string.IsNullOrEmpty(sCriterio) ? "" : " where " + sCriterio)
                + (string.IsNullOrEmpty(sOrdem) ? "" : " order by " + sOrdem) + " limit 1";

            using (var conexao = ConexaoBD(Plu))
            using (var command = new SQLiteCommand(query, conexao))
            {
                string retorno = Convert.ToString(command.ExecuteScalar());
                if (string.IsNullOrEmpty(retorno))
                    retorno = sTipo == "N" ? "0" : "";
                return retorno;
            }
        }

        /// <summary>
        /// Reads JSON into a DataContract type (DataMember names are the JSON keys).
        /// </summary>
        public static T DeserializeJSon<T>(string jsonData)
        {
            var serializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(T));
            using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(jsonData)))
                return (T)serializer.ReadObject(stream);
        }
    }
}
