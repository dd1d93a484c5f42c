/*
 * Sends each pending sale in smarttef_vendas to the payment service as a charge, or asks the
 * service to remove it. NewItem reads rows with status 0, or status 1 flagged excluir, builds the
 * request body and calls EnvioNovoItem. EnvioNovoItem posts the body and stores the request, the
 * reply and status 1 on the row. Sales flagged for removal are then moved to status 3. NewItem
 * sets the static config field and EnvioNovoItem reads it, so NewItem must run first.
 */
using LinearMonitorCommons.DB;
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Text;

namespace MideZo.Model.POSControle
{
    public class SmartTEFNewItem
    {
        /// <summary>
        /// Replaced on each NewItem call. EnvioNovoItem reads it for the URL and the subscription
        /// key.
        /// </summary>
        private static SmartTEFConfig config;

        /// <summary>
        /// Inclue item na cobrança da SmartTEF
        /// </summary>
        public static void NewItem(int filial, IDbConnection conexao_)
        {
            try
            {
                config = new SmartTEFConfig(filial, conexao_);
                // Status 0 rows are new sales. Status 1 rows with excluir 1 were already sent and
                // now need a delete request.
                string sql = "select * from smarttef_vendas " +
                    $"where filial = {filial} and (status = 0 or " +
                    $"(status = 1 and excluir = 1)) order by id";

                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao_, -1, CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            Int64 id = dr.GetInt32(dr.GetOrdinal("id"));
                            Int64 cupom = dr.GetInt32(dr.GetOrdinal("cupom"));
                            Int32 caixa = dr.GetInt16(dr.GetOrdinal("caixa"));
                            string valor = dr.GetString(dr.GetOrdinal("valor"));
                            // A token is fetched for every row through the second connection,
                            // while the reader itself uses conexao_.
                            string auth = SmartTEFAuth.Auth(filial, conexao);

                            jsonEnvio jsonEnvio = new jsonEnvio();
                            jsonEnvio.NumSerialPOS = "";

                            // This must match the id GetStatus queries. The cupom takes its six
                            // digits, so caixa 3 and cupom 1234 give 3001234.
                            string IDCobranca = caixa.ToString() + cupom.ToString("000000");

                            // The id goes out as a JSON number, e.g. 3001234 without quotes.
                            // GetStatus sends it as the string "3001234".
                            jsonEnvio.IDCobranca = Convert.ToInt64(IDCobranca);
                            jsonEnvio.IDPagamento = "";
                            jsonEnvio.QTParcelas = "";
                            // Nome carries the unpadded cupom, so 1234 gives "1234".
                            jsonEnvio.Extras = new ExtrasPOS { CPF = "", Nome = $"{cupom}" };
                            // A comma decimal separator is turned into a dot: "12,50" becomes
                            // "12.50".
                            jsonEnvio.Valor = valor.Replace(",", ".");

                            // Remove a venda do SmartTEF se a flag for 1
                            if (dr.GetInt16(dr.GetOrdinal("excluir")) == 1)
                            {
                                // Otherwise Action stays null, and EmitDefaultValue = false leaves
                                // the action key out of the JSON.
                                jsonEnvio.Action = "delete";
                            }

                            // EnvioNovoItem sets status 1 even for a delete, so the status 3
                            // update below must come after it.
                            EnvioNovoItem(id, auth, jsonEnvio);

                            // Apaga a venda do controle
                            if (dr.GetInt16(dr.GetOrdinal("excluir")) == 1)
                            {
                                // Status 3 takes the row out of this query and out of GetStatus,
                                // which only reads status 1.
                                sql = $"update smarttef_vendas set status = 3 where id = {id}";
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Exceptions are rethrown and end the loop. Rows not yet sent keep their status
                // and are retried on the next call.
                throw;
            }
        }

        /// <summary>
        /// Envio do item da venda para a SmartTEF
        /// </summary>
        public static void EnvioNovoItem(Int64 id, string auth, jsonEnvio item)
        {
            try
            {
                // Depends on config having been set by NewItem.
                string url = ApiUrl.SmartPOSUrlNewItem(config);

                string jsonEnvio = Newtonsoft.Json.JsonConvert.SerializeObject(item);

                WebRequest request_ = WebRequest.Create(url);
                request_.Method = "POST";
                request_.ContentType = "application/json";
                request_.Headers.Add("Ocp-Apim-Subscription-Key", config.Token ?? "");
                request_.Headers.Add("Authorization", "Bearer " + auth);

                byte[] byteArray_ = Encoding.UTF8.GetBytes(jsonEnvio);
                request_.ContentLength = byteArray_.Length;

                using (Stream dataStream = request_.GetRequestStream())
                {
                    dataStream.Write(byteArray_, 0, byteArray_.Length);
                }

                // The row is updated only after a successful reply. If the request throws, the row
                // keeps its old status.
                using (WebResponse response = request_.GetResponse())
                {
                    using (Stream reader = response.GetResponseStream())
                    {
                        using (StreamReader responseFromServer = new StreamReader(reader))
                        {
                            string responseString = responseFromServer.ReadToEnd();

                            // The sent JSON and the reply are both escaped so they fit inside the
                            // quoted SQL literals.
                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"update smarttef_vendas set json_envio = '{EscapaTexto(jsonEnvio)}', " +
                                $"json_envio_resposta = '{EscapaTexto(responseString)}', status = 1 " +
                                $"where id = {id}");
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes for quoted SQL literals, and turns null into empty
        /// text.
        /// </summary>
        private static string EscapaTexto(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        [DataContract]
        public class jsonEnvio
        {
            [DataMember(Name = "NumSerialPOS")]
            public string NumSerialPOS { get; set; }
            [DataMember(Name = "IDCobranca")]
            public Int64 IDCobranca { get; set; }
            [DataMember(Name = "IDPagamento")]
            public string IDPagamento { get; set; }
            [DataMember(Name = "QTParcelas")]
            public string QTParcelas { get; set; }
            [DataMember(Name = "Extras")]
            public ExtrasPOS Extras { get; set; }
            /// <summary>
            /// Valor is serialized under the JSON name Amount.
            /// </summary>
            [DataMember(Name = "Amount")]
            public string Valor { get; set; }
            [DataMember(Name = "action", IsRequired = false, EmitDefaultValue = false)]
            public string Action { get; set; }
        }

        public class ExtrasPOS
        {
            [DataMember(Name = "CPF")]
            public string CPF { get; set; }
            [DataMember(Name = "Nome")]
            public string Nome { get; set; }
        }
    }
}
