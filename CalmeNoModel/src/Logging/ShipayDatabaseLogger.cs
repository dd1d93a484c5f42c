using System;
using System.Reflection;
using RenveLio.Logging;

namespace CalmeNo.Logging.Shipay
{
    /// <summary>
    /// Database side of Logger&lt;ShipayDatabaseLogger&gt;: the error goes to the system's error log
    /// (logerro) through EvneNex. A failed write never reaches the caller.
    /// </summary>
    public class ShipayDatabaseLogger : IDatabaseLogger
    {
        public void LogError(Exception exception, string mensagem, LogLevel level, string id = "")
        {
            try
            {
                EvneNex.DB.DBHelper.TrataErroLog(exception, MethodBase.GetCurrentMethod(), "Shipay " + (string.IsNullOrEmpty(id) ? "" : id + " ") + mensagem);
            }
            catch (Exception)
            {
            }
        }
    }
}
