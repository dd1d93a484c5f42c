/*
 * Sends form-encoded POST requests for the Bonds actions and records each call as a row in a
 * database log table. IntegracoesSG.EnviaRequisicaoPOST loads the branch's base URL and
 * credentials from the integracao table and fills them into the caller's body. It posts the body,
 * copies selected fields of the JSON reply into the caller's dictionary, then writes one
 * Integracao_logs row through Gravar. Integracao_logs writes itself through the BaseModel field
 * list, and LocalizarPorQuery rebuilds instances from any query that returns the same columns.
 * Errors are caught and turned into false, 0 or null results rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using DorveTo.Model.Integracoes.Bonds;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using System.Reflection;
using System.Runtime.Serialization;

namespace DorveTo.Model.Integracoes
{
    [DataContract]
    
    public class Integracao_logs : BaseModel
    {
        [DataMember(Name = "id", IsRequired = false)]
        public long id { get; set; }
        [DataMember(Name = "nome_integracao", IsRequired = false)]
        public string nome_integracao { get; set; }
        [DataMember(Name = "data", IsRequired = false)]
        public string data { get; set; }
        [DataMember(Name = "hora", IsRequired = false)]
        public string hora { get; set; }
        [DataMember(Name = "filial", IsRequired = false)]
        public int filial { get; set; }
        [DataMember(Name = "origem", IsRequired = false)]
        public string origem { get; set; }
        [DataMember(Name = "id_origem", IsRequired = false)]
        public string id_origem { get; set; }
        [DataMember(Name = "url", IsRequired = false)]
        public string url { get; set; }
        [DataMember(Name = "retorno", IsRequired = false)]
        public string retorno { get; set; }
        [DataMember(Name = "payload", IsRequired = false)]
        public string payload { get; set; }
        [DataMember(Name = "status", IsRequired = false)]
        public string status { get; set; }
        /// <summary>
        /// Kept out of serialized output and filled only by Gravar's catch block with exception
        /// messages.
        /// </summary>
        [IgnoreDataMember]
        public List<string> Erros { get; set; }
        [IgnoreDataMember]
        public long ID_Transaction { get; set; }
       
        /// <summary>
        /// Tells BaseModel which table and key column to write and that the key is generated by the
        /// database. Erros starts empty so Gravar can append to it without a null check.
        /// </summary>
        public Integracao_logs()
        {
            IdAutoIncrement = true;
            NomeTabela = "Integracao_Logs";
            NomeCampoId = "Id";
            Erros = new List<string>();
        }

        /// <summary>
        /// Returns the largest id in integracao_logs, or 0 when the query returns nothing or any
        /// step throws. An empty table gives a NULL max, which Convert.ToInt64 rejects, so that
        /// case also ends as 0.
        /// </summary>
        private long RetornaUltID()
        {
            try
            {
                long ID_ULTIMO = 0;

                string query = "select max(id) as maxid from integracao_logs";
                DataRow registro = null;
                DataTable ret = ExecutaQueryDT(query);
                if(ret != null)
                    if (ret.Rows.Count > 0)
                    {
                        // Keeps only the last row, and the aggregate query returns a single row.
                        foreach (DataRow row in ret.Rows)
                        {
                            registro = row;
                        }

                        ID_ULTIMO = Convert.ToInt64(registro["maxid"]);
                    }
                if (ret != null)
                    ret.Dispose();

                return ID_ULTIMO;
            }
            catch (Exception Ex)
            {
                return 0;
            }
        }


        /// <summary>
        /// Builds the BaseModel field list from the current property values and hands it to Salvar,
        /// passing BReplace through unchanged. Returns true once the save completes. On failure it
        /// returns false after recording the message in Erros and the log, so callers must check
        /// the result rather than catch.
        /// </summary>
        public bool Gravar(bool BReplace = false)
        {
            try
            {
                Id = id;

                campos.Add(new Campo("nome_integracao", nome_integracao, "String"));
                // data is the only field typed as Date, so it must hold a string the database can
                // convert, such as the year-month-day form EnviaRequisicaoPOST writes.
                campos.Add(new Campo("data", data, "Date"));
                campos.Add(new Campo("hora", hora, "String"));
                campos.Add(new Campo("filial", filial, "Integer"));
                campos.Add(new Campo("origem", origem, "String"));
                campos.Add(new Campo("id_origem", id_origem, "String"));
                campos.Add(new Campo("url", url, "String"));
                campos.Add(new Campo("retorno", retorno, "String"));
                campos.Add(new Campo("payload", payload, "String"));
                campos.Add(new Campo("status", status, "String"));

                Id = Salvar(this, "", false, BReplace);
                // When the lowercase id is still 0, Salvar's return value in Id is replaced by the
                // table's current highest id from RetornaUltID.
                if (id == 0)
                {
                    Id = RetornaUltID();
                }

                return true;
            }
            catch (Exception Ex)
            {
                Erros.Add(Ex.Message);
                EvneNex.Util.CriarLog("Erro: " + Ex.Message, "Integracao_Logs", "Gravar");
                return false;
            }
        }

        /// <summary>
        /// Runs a caller-supplied query on the nfe connection and maps each row, so the query must
        /// return every column the mapper reads. No rows give an empty list, while an exception
        /// here or inside the mapper gives null.
        /// </summary>
        public static List<Integracao_logs> LocalizarPorQuery(string query)
        {
            List<Integracao_logs> lista = new List<Integracao_logs>();

            try
            {
                // Both using blocks close the reader and connection even when mapping fails.
                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.nfe))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                    {
                        lista = ConstruirIntegracao_Logs(reader);
                    }
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                EvneNex.Util.CriarLog("Erro: " + Ex.Message, "Integracao_Logs", "LocalizarPorQuery");
                return null;
            }

            return lista;
        }

        private static List<Integracao_logs> ConstruirIntegracao_Logs(IDataReader reader)
        {
            try
            {
                List<Integracao_logs> pedidosEComanda = new List<Integracao_logs>();
                while (reader.Read())
                {
                    Integracao_logs p = new Integracao_logs();
                    // GetString and GetInt32 throw on a NULL or mismatched column. That aborts the
                    // whole read, and the method returns null rather than a partial list.
                    p.nome_integracao = reader.GetString(reader.GetOrdinal("nome_integracao"));
                    p.data = reader.GetString(reader.GetOrdinal("data"));
                    p.hora = reader.GetString(reader.GetOrdinal("hora"));
                    p.filial = reader.GetInt32(reader.GetOrdinal("filial"));
                    p.origem = reader.GetString(reader.GetOrdinal("origem"));
                    p.id_origem = reader.GetString(reader.GetOrdinal("id_origem"));
                    p.url = reader.GetString(reader.GetOrdinal("url"));
                    p.retorno = reader.GetString(reader.GetOrdinal("retorno"));
                    p.payload = reader.GetString(reader.GetOrdinal("payload"));
                    p.status = reader.GetString(reader.GetOrdinal("status"));
                    
                    // Passes the reader, still on this row, to BaseModel after the named columns
                    // have been copied.
                    p.AlimentaValoresCorrentes(reader);

                    pedidosEComanda.Add(p);
                }
                return pedidosEComanda;
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                EvneNex.Util.CriarLog("Erro: " + Ex.Message, "Integracao_Logs", "ConstruirIntegracao_Logs");
                return null;
            }
        }
    }

    [DataContract]
    public class IntegracoesSG : BaseModel
    {
        /// <summary>
        /// Sends one POST for the given action and returns true only when the response was read and
        /// handled. dadosPOST is a composite format string: {0} receives the stored username and
        /// {1} the password, so literal braces in it must be doubled. data must not already hold
        /// the keys added below, because Dictionary.Add throws on duplicates.
        /// </summary>
        public bool EnviaRequisicaoPOST(string dadosPOST, ref Dictionary<string, dynamic> data, string Bonds_ACTION, int Filial, string Caixa = "")
        {
           
                Integracao_logs RegIntegracao = new Integracao_logs();

                string retorno = "";
                bool ok = false;
                
                try
                {
                    string queryintegracao = "select * from integracao where filial = " + Filial.ToString() + " and nome_integracao = 'BONDS'";
                    DataRow registro = null;
                    DataTable retintegracao = ExecutaQueryDT(queryintegracao);
                    string username = "";
                    string pwd = "";
                    string base_url = "";
                    string endpoint = "api/ecommerce.php";
                    // With no configuration row, base_url stays empty and the relative address
                    // makes request creation throw. That ends in the outer catch without a log
                    // row.
                    if (retintegracao != null)
                        if (retintegracao.Rows.Count > 0)
                        {
                            foreach (DataRow row in retintegracao.Rows)
                            {
                                registro = row;
                            }

                            username = registro["username"].ToString();
                            pwd = registro["pwd"].ToString();
                            base_url = registro["base_url"].ToString();
                            // Ensures a slash before the endpoint: a base of host/app becomes
                            // host/app/, and the address becomes host/app/api/ecommerce.php.
                            base_url = base_url.EndsWith("/") ? base_url : String.Format("{0}/", base_url);
                        }
                    if (retintegracao != null)
                        retintegracao.Dispose();

                    // For example, a body of user={0}&pass={1} receives the username and password
                    // read above.
                    dadosPOST = String.Format(dadosPOST, username, pwd);

                    // ContentLength must be the byte count rather than the character count: ç
                    // takes two UTF-8 bytes.
                    var data1 = Encoding.UTF8.GetBytes(dadosPOST);

                    var http = WebRequest.CreateHttp(base_url + endpoint);
                    http.Method = "POST";
                    http.ContentType = "application/x-www-form-urlencoded";
                    http.ContentLength = data1.Length;
                    // Eight seconds, applied to both obtaining the request stream and getting the
                    // response.
                    http.Timeout = 8000;


                    // Errors while writing the body fall outside the inner try, so they skip
                    // logging and return false.
                    using (Stream stream = http.GetRequestStream())
                    {
                        stream.Write(data1, 0, data1.Length);
                        stream.Close();
                    }

                    try
                    {
                    //criar o post para integração.

                    using (WebResponse response = http.GetResponse())
                       {
                        Stream stream = response.GetResponseStream();

                        var resp = new StreamReader(stream)
                            .ReadToEnd();

                        // The raw reply is stored for the log before parsing, so it is recorded
                        // even when deserialization fails.
                        retorno = resp.ToString();

                        //td ok! processar e retornor true
                        if (Bonds_ACTION == "getToken")
                        {
                            // Each action expects a different reply shape. An unrecognized action
                            // adds nothing to data but still ends with ok set to true.
                            var bondsRetorno = JsonConvert.DeserializeObject<retBondsToken>(resp.ToString());
                            data.Add("success", bondsRetorno.success);
                            data.Add("result", bondsRetorno.result);
                        }
                        else if (Bonds_ACTION == "registerPurchase")
                        {
                            var bondsRetorno = JsonConvert.DeserializeObject<retBondsRegister>(resp.ToString());
                            data.Add("success", bondsRetorno.success);
                            // A reply without a result object throws here after success was
                            // already added, leaving data partly filled while the call returns
                            // false.
                            data.Add("bonds_transaction_id", bondsRetorno.result.bonds_transaction_id);
                        }
                        else if(Bonds_ACTION == "registerReversal")
                        {
                            var bondsRetorno = JsonConvert.DeserializeObject<retBondsReversal>(resp.ToString());
                            data.Add("success", bondsRetorno.success);
                        }

                        stream.Close();
                            response.Close();
                            ok = true;
                       }

                    }
                    catch(Exception Ex)
                    {//pode ser time out que nao seja retornar ok.
                        // Any failure after sending lands here and produces a failure log entry: a
                        // timeout, an error status raised as WebException, or unparseable JSON.
                        ok = false;
                    }

                    //gravar log
                    RegIntegracao.nome_integracao = "BONDSCLUB";
                    // The date uses a fixed year-month-day pattern, while the time follows the
                    // current culture's short format.
                    RegIntegracao.data = DateTime.Now.ToString("yyyy-MM-dd");
                    RegIntegracao.hora = DateTime.Now.ToShortTimeString();
                    RegIntegracao.filial = Filial;
                    RegIntegracao.url = http.RequestUri.ToString();
                    RegIntegracao.origem = "ZenbeZo(WSLinear)";
                    RegIntegracao.id_origem = Caixa;
                    RegIntegracao.retorno = retorno;

                    // Failed calls keep the formatted body with status 0 so the entry holds what a
                    // resend needs. Successful calls store status 1 and no body.
                    if (!ok)
                    { //gravar a query para tentar integração
                        RegIntegracao.payload = dadosPOST;
                        RegIntegracao.status = "0";
                    }
                    else
                    {
                        RegIntegracao.payload = "";
                        RegIntegracao.status = "1";
                    }

                    // The boolean from Gravar is ignored, so a failed log write does not change
                    // the value returned to the caller.
                    RegIntegracao.Gravar();

                    return ok;
                }
                catch (Exception Ex)
                {
                    // Reached for failures before or while sending, such as the configuration
                    // lookup or request creation, and no log row is written on this path.
                    return false;
                }
            }
    }
}
