/*
 * Writes progress messages for one processing run into the monitor_processamentos row with that
 * id, overwriting the msg column on each call. A message flagged as header is stored and written
 * alone; later messages are prefixed with it. Each call opens its own connection and discards any
 * failure.
 */
using MySql.Data.MySqlClient;
using System;
using System.Data;
using EvneNex.DB;

namespace ZenriVan.DatabaseLoggers
{
    public class MelroNiaMonitorRealTimeLogger
    {
        /// <summary>
        /// Last header received; it starts empty and persists across calls on the same instance.
        /// </summary>
        private string _header = "";
        private readonly int _idProcessamento;

        public MelroNiaMonitorRealTimeLogger(int idProcessamento)
        {
            _idProcessamento = idProcessamento;
        }

        public void LogMensagemRealTime(string mensagem, bool header = false)
        {
            if (header)
            {
                _header = mensagem;
            }
            else
            {
                // Example: after the header "Cupons", the message "10 enviados" is written as
                // "Cupons - 10 enviados". Before any header the prefix is empty, giving " - 10
                // enviados".
                mensagem = _header + " - " + mensagem;
            }

            try
            {
                string query = "update monitor_processamentos set msg = @mensagem" +
                               " where id_processamento = @id";

                // A new connection is opened per message. Any error in connecting or updating
                // lands in the catch below and is dropped, so logging does not interrupt the
                // caller.
                using (IDbConnection connection = DBHelper.ConexaoBD(BancoConexao.Remoto))
                {
                    using (IDbCommand command = connection.CreateCommand())
                    {
                        command.CommandText = query;
                        command.Parameters.Add(new MySqlParameter("@mensagem", mensagem));
                        command.Parameters.Add(new MySqlParameter("@id", _idProcessamento));
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception)
            {
                // ignored
            }
        }
    }
}
