/*
 * Supplies a SmartTEF API token for a branch (filial) and caches it in the smarttef_auth table.
 * Auth first creates the smarttef_auth, smarttef_vendas and smarttef_vendas_pagamentos tables and
 * the extra smarttef_vendas columns when they are absent. It then reads the cached token and its
 * expiry. Only when the token is empty or expired does it call AuthNew, which posts the configured
 * credentials to the ApiUrl auth endpoint and reads the "jwt" field of the reply. A new non-empty
 * token is stored with an expiry 44 minutes ahead.
 */
using Newtonsoft.Json;
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Model.POSControle
{
    public class SmartTEFAuth
    {

        #region RECOVER AUTHORIZATION
        /// <summary>
        /// Returns the cached or freshly requested token, or an empty string when none is cached
        /// and the server returns none. Exceptions are logged through TrataErroLog and rethrown.
        /// </summary>
        public static string Auth(int filial, IDbConnection conexao_)
        {
            string tokenAuthorization = "";
            DateTime validadeAuth = DateTime.Now;

            // Built before the try block, so a failure here is logged by SmartTEFConfig itself
            // rather than by this method's catch.
            SmartTEFConfig smartTEFConfigs = new SmartTEFConfig(filial, conexao_);
            try
            {
                if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente("smarttef_auth", conexao_))
                {
                    DBHelper.ExecutaInstrucaoSQL("create table if not exists smarttef_auth (filial smallint(3) not null default 0, \r\n" +
                        "                        auth longtext, validade datetime, primary key(filial)) engine=" + Ini.Engine);
                }

                if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente("smarttef_vendas", conexao_))
                {
                    DBHelper.ExecutaInstrucaoSQL("create table if not exists smarttef_vendas (id int(11) not null auto_increment, cupom varchar(6) not null default '', data date not null, caixa varchar(3) not null default '', " +
                        "filial smallint(3) not null default 0, valor decimal(16,3) not null default 0, " +
                        "status smallint(1) not null default 0, excluir smallint(1) not null default 0, cpf varchar(20) not null default '', nome varchar(255) not null default '', " +
                        "json_envio longtext, json_envio_resposta longtext, json_consulta_resposta longtext, primary key (id), index idx1 (cupom, data, caixa, filial)) engine=" + Ini.Engine);
                }

                // These columns are not in the create statement above, so checking them separately
                // gives both new and existing tables the operador and json_pagamentos columns.
                if (!DBHelper.ExisteCampoTabela("smarttef_vendas", "operador", BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL("alter table smarttef_vendas add operador varchar(14) not null default ''");
                }

                if (!DBHelper.ExisteCampoTabela("smarttef_vendas", "json_pagamentos", BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL("alter table smarttef_vendas add json_pagamentos longtext after json_consulta_resposta");
                }

                if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente("smarttef_vendas_pagamentos", conexao_))
                {
                    DBHelper.ExecutaInstrucaoSQL("create table smarttef_vendas_pagamentos (id int(11) not null default 0, nsu varchar(40) not null default '', dtpagamento datetime, " +
                        "teftipo varchar(40) not null default '', tefautorizacao varchar(40) not null default '', valor decimal(16,3) not null default 0, " +
                        "parcelas smallint(2) not null default 0, index idx1(id), index idx2(dtpagamento)) engine=" + Ini.Engine);
                }

                // A null validade is replaced by the database's current date and time, so
                // GetDateTime never meets a DBNull, and a null auth becomes an empty string. With
                // no row for the branch the token stays empty, which forces a new request below.
                using (IDataReader readerAuth = LinearMonitorCommons.DB.DBHelper.RecuperaReader("select coalesce(auth, '') as auth, coalesce(validade, concat(curdate(), ' ', " +
                    $"curtime())) as validade from smarttef_auth where filial = {filial}", conexao_, -1, CommandBehavior.Default))
                {
                    if (DBHelper.HasRow(readerAuth))
                    {
                        if (readerAuth.Read())
                        {
                            tokenAuthorization = readerAuth.GetString(readerAuth.GetOrdinal("auth")); ;
                            validadeAuth = readerAuth.GetDateTime(readerAuth.GetOrdinal("validade")); ;
                        }
                    }
                }

                // Example: a token stored at 10:00 carries validade 10:44, so a call at 10:45
                // requests a new one.
                if (tokenAuthorization.Equals("") || validadeAuth < DateTime.Now)
                {
                    tokenAuthorization = AuthNew(filial, smartTEFConfigs);
                    if (!tokenAuthorization.Equals(""))
                    {
                        // filial is the primary key, so replace into overwrites the branch's
                        // earlier row rather than adding a second one.
                        DBHelper.ExecutaInstrucaoSQL($"replace into smarttef_auth values ({filial}, '{EscapaSql(tokenAuthorization)}', " +
                            $"'{LinearMonitorCommons.Helper.FormataData(DateTime.Now.AddMinutes(44), 2)}')");
                    }
                }
                return tokenAuthorization;
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }

        }
        #endregion

        #region NEW AUTHORIZATION
        /// <summary>
        /// Posts a form-encoded body with the url-encoded Usuario and Senha, and sends Token in the
        /// Ocp-Apim-Subscription-Key header (empty when Token is null). A non-success HTTP status
        /// makes GetResponse throw a WebException, which reaches the caller. A reply that
        /// deserializes to null, or that lacks "jwt", yields an empty string. Caching is left to
        /// Auth.
        /// </summary>
        public static string AuthNew(int filial, SmartTEFConfig config)
        {
            string tokenAuthorization = "";

            try
            {
                string url = ApiUrl.SmartPOSUrlAuth(config);
                string postData = "username=" + WebUtility.UrlEncode(config.Usuario) + "&password=" + WebUtility.UrlEncode(config.Senha);

                HttpWebRequest http = (HttpWebRequest)HttpWebRequest.Create(url);
                http.Method = "POST";
                http.ContentType = "application/x-www-form-urlencoded";
                http.Headers.Add("Ocp-Apim-Subscription-Key", config.Token ?? "");
                Byte[] bytes = System.Text.Encoding.UTF8.GetBytes(postData);
                http.ContentLength = bytes.Length;

                using (Stream writer = http.GetRequestStream())
                {
                    writer.Write(bytes, 0, bytes.Length);
                };

                using (WebResponse httpResponse = http.GetResponse())
                {
                    using (Stream strret = httpResponse.GetResponseStream())
                    {
                        using (StreamReader sr = new StreamReader(strret))
                        {
                            var tokenJson = JsonConvert.DeserializeObject<TokenAuth>(sr.ReadToEnd());
                            
                            tokenAuthorization = tokenJson?.tokenAuth ?? "";
                        }
                    }
                };

            }
            catch (Exception)
            {
                throw;
            }

            return tokenAuthorization;
        }

        /// <summary>
        /// Json.NET honours DataContract and DataMember, so the reply's "jwt" property maps to
        /// tokenAuth.
        /// </summary>
        [DataContract()]
        private class TokenAuth
        {
            [DataMember(Name = "jwt")]
            public string tokenAuth { set; get; }
        }

        /// <summary>
        /// Doubles backslashes and single quotes so the value fits inside a single-quoted SQL
        /// literal; null becomes empty. Example: a'b\c becomes a''b\\c.
        /// </summary>
        private static string EscapaSql(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        #endregion
    }

}
