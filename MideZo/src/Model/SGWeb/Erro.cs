/*
 * Flags rows of one queue table as failed and stores the error details. The table name is fixed in
 * the constructor. Each Registrar overload builds an UPDATE that sets possui_erro = 1 along with
 * the message and timestamp, for one id or for a comma-separated id list. The
 * SerializationException overload stores the exception message with the code 999. The
 * HttpResponseMessage overload stores the response body, status code, request URI and verb. Errors
 * are logged through TrataErroLog and rethrown.
 */
using System;
using System.Net.Http;
using System.Reflection;
using System.Runtime.Serialization;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.SGWeb
{
    public class Erro
    {
        public string NomeTabela { get; set; }

        public Erro(string nomeTabela)
        {
            NomeTabela = nomeTabela;
        }
        public void Registrar(long id, SerializationException serializationEx)
        {
            try
            {
                // The message is passed through TrataCaracteresEspeciaisBD before being placed
                // inside the quoted SQL literal, and the time is formatted by Helper.FormataData.
                string update =
                    string.Format("update {0}", NomeTabela) +
                    string.Format(" set possui_erro = 1, mensagem_erro = '{0}', data_hora_erro = '{1}', http_codigo_retorno = {2}", LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(serializationEx.Message), Helper.FormataData(DateTime.Now, 2), 999) +
                    " where id = " + id.ToString();

                DBHelper.ExecutaInstrucaoSQL(update);

            }
            catch (Exception e)
            {
                EvneNex.DB.DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        public void Registrar(long id, HttpResponseMessage response, string ids_ = null)
        {
            try
            {
                string update = string.Format("update {0}", NomeTabela);
                update += string.Format(" set possui_erro = 1,");
                // Reads the whole response body synchronously. RequestMessage must be set on the
                // response for the uri and verb columns below.
                update += string.Format(" mensagem_erro = '{0}',", LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(response.Content.ReadAsStringAsync().Result));
                update += string.Format(" data_hora_erro = '{0}',", Helper.FormataData(DateTime.Now, 2));
                update += string.Format(" http_codigo_retorno = {0},", (int)response.StatusCode);
                update += string.Format(" uri_erro = '{0}',", response.RequestMessage.RequestUri.AbsoluteUri);
                update += string.Format(" verbo_http_erro = '{0}'", response.RequestMessage.Method);

                // When ids_ is given, id is ignored and every listed row is updated, e.g. ids_
                // "4,7" gives "where id in (4,7)".
                if (string.IsNullOrEmpty(ids_))
                {
                    update += " where id = " + id.ToString();
                }
                else
                {
                    update += " where id in (" + ids_ + ")";
                }

                BaseModel.ExecutaQuery(update);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Widens the int id to long and uses the single-row form with no id list.
        /// </summary>
        public void Registrar(Int32 id, HttpResponseMessage response)
        {
            try
            {
                Registrar(Convert.ToInt64(id), response);
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }

    class NamespaceDoc
    {
    }
}
