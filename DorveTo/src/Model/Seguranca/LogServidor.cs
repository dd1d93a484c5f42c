using System;
using System.Linq;
using System.Data;
using System.Runtime.Serialization;
using EvneNex;
using EvneNex.Model;
using System.Reflection;
using EvneNex.DB;

namespace  DorveTo.Model.Seguranca
{
    [DataContract]
    public class LogServidor : BaseModel
    {
        /// <summary>
        /// Backing text for Log. No code here resets it, so repeated reads on the same instance
        /// return earlier rows again, followed by the new ones.
        /// </summary>
        private string log;

        [DataMember(Name = "agent")]
        public string Agent { get; set; }

        [DataMember(Name = "url")]
        public string Url { get; set; }

        [DataMember(Name = "data_hora")]
        public DateTime Date_Time { get; set; }

        [DataMember(Name = "headers")]
        public string Headers { get; set; }

        [DataMember(Name = "body")]
        public string Body { get; set; }

        [DataMember(Name = "token")]
        public string Token { get; set; }

        [DataMember(Name = "tipo")]
        public string Tipo { get; set; }

        [DataMember(Name = "metodo")]
        public string Metodo { get; set; }

        public string Log
        {
            get { return log; }
            // Every assignment appends " | ". Starting from null, Log += "7" stores "7 | ", and a
            // following Log += "GET" stores "7 | GET | ".
            set { log = value + " | "; }
        }

        /// <summary>
        /// Configures the inherited table name, key column name and auto-increment flag for this
        /// model.
        /// </summary>
        public LogServidor()
        {
            NomeTabela = "wslinear_Log";
            NomeCampoId = "id";
            IdAutoIncrement = true;
        }

        public bool Gravar()
        {
            // Clearing first stops fields from an earlier Gravar on this instance from piling up
            // in the inherited campos list.
            campos.Clear();
            campos.Add(new Campo("agent", this.Agent, "String"));
            campos.Add(new Campo("url", this.Url, "String"));
            campos.Add(new Campo("data_hora", this.Date_Time, "DateTime"));
            campos.Add(new Campo("headers", this.Headers, "String"));
            campos.Add(new Campo("body", this.Body, "String"));
            campos.Add(new Campo("token", this.Token, "String"));
            campos.Add(new Campo("tipo", this.Tipo, "String"));
            campos.Add(new Campo("metodo", this.Metodo, "String"));
            Salvar(this);

            // Returns true whenever Salvar returns; failures surface only as exceptions.
            return true;
        }
        public bool Excluir(int quantDiasExclusao)
        {
            try
            {
                // With 30, the cutoff is the current moment minus 30 days, and rows whose
                // data_hora date falls before it are deleted.
                DateTime dataLimite = (DateTime.Now.AddDays(- quantDiasExclusao));
                string query = "delete from wslinear_log where date(data_hora) < '" + Util.FormataData(dataLimite) + "'";
                              
                ExecutaQuery(query);
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        public string Todos(string tipo, ref int ultimoID)
        {
            try
            {
                // Acts as a cursor: ultimoID 41 returns only ids 42 and up. tipo is escaped
                // because it is spliced into the SQL text.
                string query = string.Format("select * from wslinear_log where tipo = '{0}' and id > {1}", EscaparSql(tipo), ultimoID);
                return LocalizarPorQuery(query, ref ultimoID);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public string LocalizarPorQuery(string query, ref int ultimoID)
        {
            string retornoLog = "";
            try
            {
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        retornoLog = ConstruirLogServidor(reader, ref ultimoID);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return retornoLog;
        }
        private  string ConstruirLogServidor(IDataReader reader, ref int ultimoID) 
        {
            try
            {
                // Fields are appended in the order id, agent, url, body, data_hora, headers,
                // token, tipo, metodo, each followed by " | ". Nothing marks where one row ends
                // and the next begins.
                while (reader.Read())
                {
                    Log += reader.GetInt32(reader.GetOrdinal("id")).ToString();
                    // Convert.ToString turns a DBNull column into an empty string, so a null
                    // column still adds an empty field.
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("agent")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("url")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("body")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("data_hora")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("headers")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("token")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("tipo")));
                    Log += Convert.ToString(reader.GetValue(reader.GetOrdinal("metodo")));

                    ultimoID = reader.GetInt32(reader.GetOrdinal("id"));
                }
                
            }
            catch (Exception ex)
            {
                // Errors are logged and not rethrown, so the caller gets whatever text was built
                // before the failure.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return Log;
        }

        public bool IniciarLogServidor(int quantDiasLog)
        {
            try
            {
                // Only the enabled flag and the retention days are set on a fresh
                // ConfiguracaoWSLinear, and its Gravar result is returned.
                var wslinearConfig = new EvneNex.Model.ConfiguracaoWSLinear();
                wslinearConfig.LogServidorHabilitado = true;
                wslinearConfig.LogServidorDias = quantDiasLog;
                return wslinearConfig.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
        }
        public bool FinalizarLogServidor()
        {
            try
            {
                // Sets only the flag to false; LogServidorDias keeps the new object's default.
                var wslinearConfig = new EvneNex.Model.ConfiguracaoWSLinear();
                wslinearConfig.LogServidorHabilitado = false;
                return wslinearConfig.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes, so O'Brien becomes O''Brien inside the quoted SQL
        /// value. Null stays null and then formats as an empty string.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
